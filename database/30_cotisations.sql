-- Contributions, contribution types, compta list versions and orders (tables, Action procedures, read procedures).

-- TypeCotisation (FAC_TYPE_COTISATION)
CREATE TABLE dbo.fac_type_cotisation (
    idtypecotisation serial PRIMARY KEY,
    cdcampagne varchar(200) NULL,
    espece varchar(200) NULL,
    cdorganisme varchar(200) NULL,
    cdprestation integer NULL,
    tauxminremisenotifelectronique integer NULL,
    avecremisenotifelectronique boolean NULL,
    minnbbovins numeric(18,4) NULL,
    maxnbbovins numeric(18,4) NULL,
    libelle varchar(200) NULL,
    modeselection varchar(200) NULL,
    departementselection varchar(200) NULL,
    soustypecotisation varchar(200) NULL,
    avecremboursementn98 boolean NULL,
    franchiseremboursementn98 integer NULL,
    dtrechactifoc timestamp NULL,
    onlyactifsdtjour boolean NULL,
    avecforfaitnotifelec boolean NULL,
    aveccotisationcpb boolean NULL,
    avecdoccircoc boolean NULL,
    avecforfaitelevagevolaille boolean NULL,
    avecdetailvolaille boolean NULL,
    avecfactbouclesn10 boolean NULL,
    avecfactbouclesr2elec boolean NULL,
    nbbovinsarrondi boolean NULL,
    avecarticlefacultatif boolean NULL,
    codebarreversion integer NULL,
    titrearticlefacultatif varchar(200) NULL,
    cdtypecotistrfatm integer NULL,
    cdorganismeprest varchar(200) NULL,
    forcerdatevaleur boolean NULL,
    datevaleurforcee date NULL,
    usedtmisefact boolean NULL,
    aveccaissecoupdurvolaille boolean NULL,
    avecfactmouvements boolean NULL,
    avecfactbouclesnaisbov boolean NULL,
    avecfactbouclesr2 boolean NULL,
    avecfactbouclesn98 boolean NULL,
    avecfactbouclesr2conv boolean NULL,
    avecfactveauxcpb boolean NULL);
CREATE FUNCTION dbo.action_fac_type_cotisation(mode text, idtypecotisation integer, cdcampagne varchar(200), espece varchar(200), cdorganisme varchar(200), cdprestation integer, tauxminremisenotifelectronique integer, avecremisenotifelectronique boolean, minnbbovins numeric(18,4), maxnbbovins numeric(18,4), libelle varchar(200), modeselection varchar(200), departementselection varchar(200), soustypecotisation varchar(200), avecremboursementn98 boolean, franchiseremboursementn98 integer, dtrechactifoc timestamp, onlyactifsdtjour boolean, avecforfaitnotifelec boolean, aveccotisationcpb boolean, avecdoccircoc boolean, avecforfaitelevagevolaille boolean, avecdetailvolaille boolean, avecfactbouclesn10 boolean, avecfactbouclesr2elec boolean, nbbovinsarrondi boolean, avecarticlefacultatif boolean, codebarreversion integer, titrearticlefacultatif varchar(200), cdtypecotistrfatm integer, cdorganismeprest varchar(200), forcerdatevaleur boolean, datevaleurforcee date, usedtmisefact boolean, aveccaissecoupdurvolaille boolean, avecfactmouvements boolean, avecfactbouclesnaisbov boolean, avecfactbouclesr2 boolean, avecfactbouclesn98 boolean, avecfactbouclesr2conv boolean, avecfactveauxcpb boolean)
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_type_cotisation AS x (cdcampagne, espece, cdorganisme, cdprestation, tauxminremisenotifelectronique, avecremisenotifelectronique, minnbbovins, maxnbbovins, libelle, modeselection, departementselection, soustypecotisation, avecremboursementn98, franchiseremboursementn98, dtrechactifoc, onlyactifsdtjour, avecforfaitnotifelec, aveccotisationcpb, avecdoccircoc, avecforfaitelevagevolaille, avecdetailvolaille, avecfactbouclesn10, avecfactbouclesr2elec, nbbovinsarrondi, avecarticlefacultatif, codebarreversion, titrearticlefacultatif, cdtypecotistrfatm, cdorganismeprest, forcerdatevaleur, datevaleurforcee, usedtmisefact, aveccaissecoupdurvolaille, avecfactmouvements, avecfactbouclesnaisbov, avecfactbouclesr2, avecfactbouclesn98, avecfactbouclesr2conv, avecfactveauxcpb)
        VALUES ($3, $4, $5, $6, nullif($7, 0), $8, $9, $10, $11, $12, $13, $14, $15, nullif($16, 0), $17, $18, $19, $20, $21, $22, $23, $24, $25, $26, $27, $28, $29, nullif($30, 0), $31, $32, $33, $34, $35, $36, $37, $38, $39, $40, $41)
        RETURNING x.idtypecotisation INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_type_cotisation AS x SET cdcampagne = $3, espece = $4, cdorganisme = $5, cdprestation = $6, tauxminremisenotifelectronique = nullif($7, 0), avecremisenotifelectronique = $8, minnbbovins = $9, maxnbbovins = $10, libelle = $11, modeselection = $12, departementselection = $13, soustypecotisation = $14, avecremboursementn98 = $15, franchiseremboursementn98 = nullif($16, 0), dtrechactifoc = $17, onlyactifsdtjour = $18, avecforfaitnotifelec = $19, aveccotisationcpb = $20, avecdoccircoc = $21, avecforfaitelevagevolaille = $22, avecdetailvolaille = $23, avecfactbouclesn10 = $24, avecfactbouclesr2elec = $25, nbbovinsarrondi = $26, avecarticlefacultatif = $27, codebarreversion = $28, titrearticlefacultatif = $29, cdtypecotistrfatm = nullif($30, 0), cdorganismeprest = $31, forcerdatevaleur = $32, datevaleurforcee = $33, usedtmisefact = $34, aveccaissecoupdurvolaille = $35, avecfactmouvements = $36, avecfactbouclesnaisbov = $37, avecfactbouclesr2 = $38, avecfactbouclesn98 = $39, avecfactbouclesr2conv = $40, avecfactveauxcpb = $41
         WHERE x.idtypecotisation = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_type_cotisation AS x WHERE x.idtypecotisation = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;

-- TypeCotisationCoupDurVolailleDetail (FAC_TYPE_COTISATION_DETAIL_CDVOL)
CREATE TABLE dbo.fac_type_cotisation_detail_cdvol (
    idtypecotisationdetailcoupdurvolaille serial PRIMARY KEY,
    cdtypecotisation integer NULL,
    typevolaille varchar(200) NULL);
CREATE FUNCTION dbo.action_fac_type_cotisation_detail_cdvol(mode text, idtypecotisationdetailcoupdurvolaille integer, cdtypecotisation integer, typevolaille varchar(200))
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_type_cotisation_detail_cdvol AS x (cdtypecotisation, typevolaille)
        VALUES ($3, $4)
        RETURNING x.idtypecotisationdetailcoupdurvolaille INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_type_cotisation_detail_cdvol AS x SET cdtypecotisation = $3, typevolaille = $4
         WHERE x.idtypecotisationdetailcoupdurvolaille = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_type_cotisation_detail_cdvol AS x WHERE x.idtypecotisationdetailcoupdurvolaille = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;

-- Cotisation (FAC_COMPL_COTISATION)
CREATE TABLE dbo.fac_compl_cotisation (
    idcomplcotisation serial PRIMARY KEY,
    typetiers integer NULL,
    numerotiers varchar(200) NULL,
    numdetenteur varchar(200) NULL,
    cdannee varchar(200) NULL,
    cdorganisme varchar(200) NULL,
    cdtypecotisation integer NULL,
    typefacture varchar(200) NULL,
    dtcreation date NULL,
    commentaire varchar(200) NULL,
    categorie varchar(200) NULL,
    adhnotifelectronique smallint NULL,
    sectcl varchar(200) NULL,
    dteditlivrebovin timestamp NULL,
    nbbovins numeric(18,4) NULL,
    nbpageslivrebovin smallint NULL,
    nbmvtpapier integer NULL,
    nbmvtelectronique integer NULL,
    nbmvtignore integer NULL,
    avecremise smallint NULL,
    quantiteremise numeric(18,4) NULL,
    avecremisenotifelectronique smallint NULL,
    avecpartasda smallint NULL,
    avecpartgds smallint NULL,
    avecpartfdsea smallint NULL,
    avecpartede smallint NULL,
    avecpartcaissesolidarite smallint NULL,
    avecremboursementn98 smallint NULL,
    nbtotaln98 numeric(18,4) NULL,
    nbremboursementn98 numeric(18,4) NULL,
    aveccvobovins smallint NULL,
    ubevache numeric(18,4) NULL,
    ubeautrebovins numeric(18,4) NULL,
    avecforfaitbovins smallint NULL,
    avecnbbovins smallint NULL,
    avecforfaitoc smallint NULL,
    avecforfaitcvooc smallint NULL,
    aveccvoovins smallint NULL,
    aveccvocaprins smallint NULL,
    anneerecensementoc varchar(200) NULL,
    ovinslaitreproducteurs numeric(18,4) NULL,
    ovinsviandereproducteurs numeric(18,4) NULL,
    caprinslaitreproducteurs numeric(18,4) NULL,
    caprinsviandereproducteurs numeric(18,4) NULL,
    ovinsengraissesanneepassee numeric(18,4) NULL,
    caprinsengraissesanneepassee numeric(18,4) NULL,
    dtvaleur date NULL,
    modenbbovins varchar(200) NULL,
    avecabonotifelec smallint NULL,
    estaboestelevagebovin smallint NULL,
    estaboestelevageovin smallint NULL,
    estabositeneutrebovin smallint NULL,
    estabositeneutreovin smallint NULL,
    estaboftp smallint NULL,
    avecabocpb smallint NULL,
    avecdoccircoc smallint NULL,
    nbdoccircoc integer NULL,
    cdtransfertdetteatm integer NULL,
    avecforfaitelevagebovin smallint NULL,
    avecforfaitelevagebovingds smallint NULL,
    avecforfaitelevagevolaille smallint NULL,
    aveccvovolaille smallint NULL,
    avecpartcaissesolidarite2 smallint NULL,
    avecfactbouclesn10 smallint NULL,
    nbbouclesn10hdx smallint NULL,
    nbbouclesn10fdx smallint NULL,
    avecfactbouclesr2elec smallint NULL,
    nbbouclesr2hdx smallint NULL,
    nbbouclesr2fdx smallint NULL,
    cdcomplcotistrfatm integer NULL,
    cdorganismeprest varchar(200) NULL,
    avecforfaitcvobovins smallint NULL,
    avecpartgdsasdarech smallint NULL,
    avecpartfmse smallint NULL,
    avecpartcaissecoupdur smallint NULL,
    avecforfaitelevageocgds smallint NULL,
    avecpartgdsoc smallint NULL,
    avecpartfmseoc smallint NULL,
    avecnewforfaitcvooc smallint NULL,
    ovinslaitnesanneepassee numeric(18,4) NULL,
    ovinsviandenesanneepassee numeric(18,4) NULL,
    caprinslaitnesanneepassee numeric(18,4) NULL,
    caprinsviandenesanneepassee numeric(18,4) NULL,
    aveccvoovinscaprins smallint NULL,
    avecpartasdaverte smallint NULL,
    avecpartasdajaune smallint NULL,
    avecpartasdavertejaune smallint NULL,
    aveccaissecoupdurvolaille smallint NULL,
    nbcaissecoupdurvolaille numeric(18,4) NULL,
    avecfactmouvements smallint NULL,
    dtminabonotifbovin date NULL,
    avecfactbouclesnaisbov smallint NULL,
    avecfactbouclesr2 smallint NULL,
    avecfactbouclesn98 smallint NULL,
    nbbouclesn98 smallint NULL,
    avecfactbouclesr2conv smallint NULL,
    nbbouclesr2conv smallint NULL,
    avecfactveauxcpb smallint NULL,
    nbveauxcpb smallint NULL);
CREATE FUNCTION dbo.action_fac_compl_cotisation(mode text, idcomplcotisation integer, typetiers integer, numerotiers varchar(200), numdetenteur varchar(200), cdannee varchar(200), cdorganisme varchar(200), cdtypecotisation integer, typefacture varchar(200), dtcreation date, commentaire varchar(200), categorie varchar(200), adhnotifelectronique boolean, sectcl varchar(200), dteditlivrebovin timestamp, nbbovins numeric(18,4), nbpageslivrebovin smallint, nbmvtpapier integer, nbmvtelectronique integer, nbmvtignore integer, avecremise boolean, quantiteremise numeric(18,4), avecremisenotifelectronique boolean, avecpartasda boolean, avecpartgds boolean, avecpartfdsea boolean, avecpartede boolean, avecpartcaissesolidarite boolean, avecremboursementn98 boolean, nbtotaln98 numeric(18,4), nbremboursementn98 numeric(18,4), aveccvobovins boolean, ubevache numeric(18,4), ubeautrebovins numeric(18,4), avecforfaitbovins boolean, avecnbbovins boolean, avecforfaitoc boolean, avecforfaitcvooc boolean, aveccvoovins boolean, aveccvocaprins boolean, anneerecensementoc varchar(200), ovinslaitreproducteurs numeric(18,4), ovinsviandereproducteurs numeric(18,4), caprinslaitreproducteurs numeric(18,4), caprinsviandereproducteurs numeric(18,4), ovinsengraissesanneepassee numeric(18,4), caprinsengraissesanneepassee numeric(18,4), dtvaleur date, modenbbovins varchar(200), avecabonotifelec boolean, estaboestelevagebovin boolean, estaboestelevageovin boolean, estabositeneutrebovin boolean, estabositeneutreovin boolean, estaboftp boolean, avecabocpb boolean, avecdoccircoc boolean, nbdoccircoc integer, cdtransfertdetteatm integer, avecforfaitelevagebovin boolean, avecforfaitelevagebovingds boolean, avecforfaitelevagevolaille boolean, aveccvovolaille boolean, avecpartcaissesolidarite2 boolean, avecfactbouclesn10 boolean, nbbouclesn10hdx smallint, nbbouclesn10fdx smallint, avecfactbouclesr2elec boolean, nbbouclesr2hdx smallint, nbbouclesr2fdx smallint, cdcomplcotistrfatm integer, cdorganismeprest varchar(200), avecforfaitcvobovins boolean, avecpartgdsasdarech boolean, avecpartfmse boolean, avecpartcaissecoupdur boolean, avecforfaitelevageocgds boolean, avecpartgdsoc boolean, avecpartfmseoc boolean, avecnewforfaitcvooc boolean, ovinslaitnesanneepassee numeric(18,4), ovinsviandenesanneepassee numeric(18,4), caprinslaitnesanneepassee numeric(18,4), caprinsviandenesanneepassee numeric(18,4), aveccvoovinscaprins boolean, avecpartasdaverte boolean, avecpartasdajaune boolean, avecpartasdavertejaune boolean, aveccaissecoupdurvolaille boolean, nbcaissecoupdurvolaille numeric(18,4), avecfactmouvements boolean, dtminabonotifbovin date, avecfactbouclesnaisbov boolean, avecfactbouclesr2 boolean, avecfactbouclesn98 boolean, nbbouclesn98 smallint, avecfactbouclesr2conv boolean, nbbouclesr2conv smallint, avecfactveauxcpb boolean, nbveauxcpb smallint)
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_compl_cotisation AS x (typetiers, numerotiers, numdetenteur, cdannee, cdorganisme, cdtypecotisation, typefacture, dtcreation, commentaire, categorie, adhnotifelectronique, sectcl, dteditlivrebovin, nbbovins, nbpageslivrebovin, nbmvtpapier, nbmvtelectronique, nbmvtignore, avecremise, quantiteremise, avecremisenotifelectronique, avecpartasda, avecpartgds, avecpartfdsea, avecpartede, avecpartcaissesolidarite, avecremboursementn98, nbtotaln98, nbremboursementn98, aveccvobovins, ubevache, ubeautrebovins, avecforfaitbovins, avecnbbovins, avecforfaitoc, avecforfaitcvooc, aveccvoovins, aveccvocaprins, anneerecensementoc, ovinslaitreproducteurs, ovinsviandereproducteurs, caprinslaitreproducteurs, caprinsviandereproducteurs, ovinsengraissesanneepassee, caprinsengraissesanneepassee, dtvaleur, modenbbovins, avecabonotifelec, estaboestelevagebovin, estaboestelevageovin, estabositeneutrebovin, estabositeneutreovin, estaboftp, avecabocpb, avecdoccircoc, nbdoccircoc, cdtransfertdetteatm, avecforfaitelevagebovin, avecforfaitelevagebovingds, avecforfaitelevagevolaille, aveccvovolaille, avecpartcaissesolidarite2, avecfactbouclesn10, nbbouclesn10hdx, nbbouclesn10fdx, avecfactbouclesr2elec, nbbouclesr2hdx, nbbouclesr2fdx, cdcomplcotistrfatm, cdorganismeprest, avecforfaitcvobovins, avecpartgdsasdarech, avecpartfmse, avecpartcaissecoupdur, avecforfaitelevageocgds, avecpartgdsoc, avecpartfmseoc, avecnewforfaitcvooc, ovinslaitnesanneepassee, ovinsviandenesanneepassee, caprinslaitnesanneepassee, caprinsviandenesanneepassee, aveccvoovinscaprins, avecpartasdaverte, avecpartasdajaune, avecpartasdavertejaune, aveccaissecoupdurvolaille, nbcaissecoupdurvolaille, avecfactmouvements, dtminabonotifbovin, avecfactbouclesnaisbov, avecfactbouclesr2, avecfactbouclesn98, nbbouclesn98, avecfactbouclesr2conv, nbbouclesr2conv, avecfactveauxcpb, nbveauxcpb)
        VALUES ($3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13::integer, $14, $15, $16, nullif($17, 0), nullif($18, 0), nullif($19, 0), nullif($20, 0), $21::integer, $22, $23::integer, $24::integer, $25::integer, $26::integer, $27::integer, $28::integer, $29::integer, $30, $31, $32::integer, $33, $34, $35::integer, $36::integer, $37::integer, $38::integer, $39::integer, $40::integer, $41, $42, $43, $44, $45, $46, $47, $48, $49, $50::integer, $51::integer, $52::integer, $53::integer, $54::integer, $55::integer, $56::integer, $57::integer, nullif($58, 0), nullif($59, 0), $60::integer, $61::integer, $62::integer, $63::integer, $64::integer, $65::integer, nullif($66, 0), nullif($67, 0), $68::integer, nullif($69, 0), nullif($70, 0), nullif($71, 0), $72, $73::integer, $74::integer, $75::integer, $76::integer, $77::integer, $78::integer, $79::integer, $80::integer, $81, $82, $83, $84, $85::integer, $86::integer, $87::integer, $88::integer, $89::integer, $90, $91::integer, $92, $93::integer, $94::integer, $95::integer, nullif($96, 0), $97::integer, nullif($98, 0), $99::integer, nullif($100, 0))
        RETURNING x.idcomplcotisation INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_compl_cotisation AS x SET typetiers = $3, numerotiers = $4, numdetenteur = $5, cdannee = $6, cdorganisme = $7, cdtypecotisation = $8, typefacture = $9, dtcreation = $10, commentaire = $11, categorie = $12, adhnotifelectronique = $13::integer, sectcl = $14, dteditlivrebovin = $15, nbbovins = $16, nbpageslivrebovin = nullif($17, 0), nbmvtpapier = nullif($18, 0), nbmvtelectronique = nullif($19, 0), nbmvtignore = nullif($20, 0), avecremise = $21::integer, quantiteremise = $22, avecremisenotifelectronique = $23::integer, avecpartasda = $24::integer, avecpartgds = $25::integer, avecpartfdsea = $26::integer, avecpartede = $27::integer, avecpartcaissesolidarite = $28::integer, avecremboursementn98 = $29::integer, nbtotaln98 = $30, nbremboursementn98 = $31, aveccvobovins = $32::integer, ubevache = $33, ubeautrebovins = $34, avecforfaitbovins = $35::integer, avecnbbovins = $36::integer, avecforfaitoc = $37::integer, avecforfaitcvooc = $38::integer, aveccvoovins = $39::integer, aveccvocaprins = $40::integer, anneerecensementoc = $41, ovinslaitreproducteurs = $42, ovinsviandereproducteurs = $43, caprinslaitreproducteurs = $44, caprinsviandereproducteurs = $45, ovinsengraissesanneepassee = $46, caprinsengraissesanneepassee = $47, dtvaleur = $48, modenbbovins = $49, avecabonotifelec = $50::integer, estaboestelevagebovin = $51::integer, estaboestelevageovin = $52::integer, estabositeneutrebovin = $53::integer, estabositeneutreovin = $54::integer, estaboftp = $55::integer, avecabocpb = $56::integer, avecdoccircoc = $57::integer, nbdoccircoc = nullif($58, 0), cdtransfertdetteatm = nullif($59, 0), avecforfaitelevagebovin = $60::integer, avecforfaitelevagebovingds = $61::integer, avecforfaitelevagevolaille = $62::integer, aveccvovolaille = $63::integer, avecpartcaissesolidarite2 = $64::integer, avecfactbouclesn10 = $65::integer, nbbouclesn10hdx = nullif($66, 0), nbbouclesn10fdx = nullif($67, 0), avecfactbouclesr2elec = $68::integer, nbbouclesr2hdx = nullif($69, 0), nbbouclesr2fdx = nullif($70, 0), cdcomplcotistrfatm = nullif($71, 0), cdorganismeprest = $72, avecforfaitcvobovins = $73::integer, avecpartgdsasdarech = $74::integer, avecpartfmse = $75::integer, avecpartcaissecoupdur = $76::integer, avecforfaitelevageocgds = $77::integer, avecpartgdsoc = $78::integer, avecpartfmseoc = $79::integer, avecnewforfaitcvooc = $80::integer, ovinslaitnesanneepassee = $81, ovinsviandenesanneepassee = $82, caprinslaitnesanneepassee = $83, caprinsviandenesanneepassee = $84, aveccvoovinscaprins = $85::integer, avecpartasdaverte = $86::integer, avecpartasdajaune = $87::integer, avecpartasdavertejaune = $88::integer, aveccaissecoupdurvolaille = $89::integer, nbcaissecoupdurvolaille = $90, avecfactmouvements = $91::integer, dtminabonotifbovin = $92, avecfactbouclesnaisbov = $93::integer, avecfactbouclesr2 = $94::integer, avecfactbouclesn98 = $95::integer, nbbouclesn98 = nullif($96, 0), avecfactbouclesr2conv = $97::integer, nbbouclesr2conv = nullif($98, 0), avecfactveauxcpb = $99::integer, nbveauxcpb = nullif($100, 0)
         WHERE x.idcomplcotisation = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_compl_cotisation AS x WHERE x.idcomplcotisation = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;

-- DetailCotisationVolaille (FAC_COMPL_COTISATION_VOLAILLES)
CREATE TABLE dbo.fac_compl_cotisation_volailles (
    idcomplcotisvolaille serial PRIMARY KEY,
    cdcomplcotisation integer NULL,
    typevolaille varchar(200) NULL,
    dtdebperiode timestamp NULL,
    dtfinperiode timestamp NULL,
    quantite numeric(18,4) NULL,
    cdcategorieatmvolaille integer NULL);
CREATE FUNCTION dbo.action_fac_compl_cotisation_volailles(mode text, idcomplcotisvolaille integer, cdcomplcotisation integer, typevolaille varchar(200), dtdebperiode timestamp, dtfinperiode timestamp, quantite numeric(18,4), cdcategorieatmvolaille integer)
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_compl_cotisation_volailles AS x (cdcomplcotisation, typevolaille, dtdebperiode, dtfinperiode, quantite, cdcategorieatmvolaille)
        VALUES ($3, $4, $5, $6, $7, $8)
        RETURNING x.idcomplcotisvolaille INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_compl_cotisation_volailles AS x SET cdcomplcotisation = $3, typevolaille = $4, dtdebperiode = $5, dtfinperiode = $6, quantite = $7, cdcategorieatmvolaille = $8
         WHERE x.idcomplcotisvolaille = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_compl_cotisation_volailles AS x WHERE x.idcomplcotisvolaille = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;

-- VersionListeCompta (FAC_VERSION_LISTE_COMPTA)
CREATE TABLE dbo.fac_version_liste_compta (
    idversion serial PRIMARY KEY,
    cdtypecotisation integer NULL,
    cdorganisme varchar(200) NULL,
    numversion smallint NULL,
    dteditversion timestamp NULL,
    utilisateur varchar(200) NULL,
    commentaire varchar(200) NULL);
CREATE FUNCTION dbo.action_fac_version_liste_compta(mode text, idversion integer, cdtypecotisation integer, cdorganisme varchar(200), numversion smallint, dteditversion timestamp, utilisateur varchar(200), commentaire varchar(200))
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_version_liste_compta AS x (cdtypecotisation, cdorganisme, numversion, dteditversion, utilisateur, commentaire)
        VALUES ($3, $4, $5, $6, $7, $8)
        RETURNING x.idversion INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_version_liste_compta AS x SET cdtypecotisation = $3, cdorganisme = $4, numversion = $5, dteditversion = $6, utilisateur = $7, commentaire = $8
         WHERE x.idversion = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_version_liste_compta AS x WHERE x.idversion = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;

-- Commande (FAC_CDE_COMMANDE)
CREATE TABLE dbo.fac_cde_commande (
    idcommande serial PRIMARY KEY,
    numcommande smallint NULL,
    cdannee varchar(200) NULL,
    cdprestation integer NULL,
    typetiers varchar(200) NULL,
    numerotiers varchar(200) NULL,
    numdetenteur varchar(200) NULL,
    dtcreation date NULL,
    cdfabricant varchar(200) NULL,
    typefacture varchar(200) NULL,
    typepaiement varchar(200) NULL,
    detailpaiement varchar(200) NULL,
    commentaire varchar(200) NULL,
    cdorganisme varchar(200) NULL,
    cdlotcommandes integer NULL,
    moiscl varchar(200) NULL,
    sectcl varchar(200) NULL,
    dtvaleur date NULL,
    dtrealisationprestation timestamp NULL,
    boncommandeuid varchar(200) NULL,
    tauxremise numeric(18,4) NULL);
CREATE FUNCTION dbo.action_fac_cde_commande(mode text, idcommande integer, numcommande smallint, cdannee varchar(200), cdprestation integer, typetiers varchar(200), numerotiers varchar(200), numdetenteur varchar(200), dtcreation date, cdfabricant varchar(200), typefacture varchar(200), typepaiement varchar(200), detailpaiement varchar(200), commentaire varchar(200), cdorganisme varchar(200), cdlotcommandes integer, moiscl varchar(200), sectcl varchar(200), dtvaleur date, dtrealisationprestation timestamp, boncommandeuid varchar(200), tauxremise numeric(18,4))
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    -- No maker and no payment type are stored as NULL (the order reads NULL as none).
    IF $1 = 'A' THEN
        -- A new order takes the next number of its year among the orders of the same accounting set-up.
        INSERT INTO dbo.fac_cde_commande AS x (numcommande, cdannee, cdprestation, typetiers, numerotiers, numdetenteur, dtcreation, cdfabricant, typefacture, typepaiement, detailpaiement, commentaire, cdorganisme, cdlotcommandes, moiscl, sectcl, dtvaleur, dtrealisationprestation, boncommandeuid, tauxremise)
        VALUES (coalesce(nullif($3, 0), (SELECT coalesce(max(c.numcommande), 0) + 1 FROM dbo.fac_cde_commande c
                   JOIN interservices.organisme o ON trim(o.cdorganisme) = trim(c.cdorganisme)
                  WHERE c.cdannee = $4 AND o.cdcomptabilite = (SELECT o2.cdcomptabilite FROM interservices.organisme o2 WHERE trim(o2.cdorganisme) = trim($15)))), $4, $5, $6, $7, $8, $9, nullif($10, ''), $11, nullif($12, ''), $13, $14, $15, nullif($16, 0), $17, $18, $19, $20, $21, $22)
        RETURNING x.idcommande INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_cde_commande AS x SET numcommande = coalesce(nullif($3, 0), x.numcommande), cdannee = $4, cdprestation = $5, typetiers = $6, numerotiers = $7, numdetenteur = $8, dtcreation = $9, cdfabricant = nullif($10, ''), typefacture = $11, typepaiement = nullif($12, ''), detailpaiement = $13, commentaire = $14, cdorganisme = $15, cdlotcommandes = nullif($16, 0), moiscl = $17, sectcl = $18, dtvaleur = $19, dtrealisationprestation = $20, boncommandeuid = $21, tauxremise = $22
         WHERE x.idcommande = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_cde_commande AS x WHERE x.idcommande = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;


-- ---------------------------------------------------------------- read procedures: contribution types
CREATE FUNCTION dbo.sp_get_fac_type_cotisation_id(idtypecotisation integer DEFAULT NULL) RETURNS SETOF dbo.fac_type_cotisation
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_type_cotisation x WHERE x.idtypecotisation = $1 $$;
-- The type of a campaign, species and organisation; '%' as department takes any department.
CREATE FUNCTION dbo.sp_get_fac_type_cotisation(cdcampagne text DEFAULT NULL, espece text DEFAULT NULL, cdorganisme text DEFAULT NULL,
    departementselection text DEFAULT NULL, soustypecotisation text DEFAULT NULL) RETURNS SETOF dbo.fac_type_cotisation
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_type_cotisation x
     WHERE x.cdcampagne = $1 AND trim(x.espece) = trim($2) AND trim(x.cdorganisme) = trim($3)
       AND trim(x.departementselection) LIKE coalesce($4, '%')
       AND ($5 IS NULL OR trim(coalesce(x.soustypecotisation, '')) = trim($5))
     ORDER BY x.idtypecotisation LIMIT 1 $$;
-- Elements attached to a type: its contributions.
CREATE FUNCTION dbo.sp_getused_fac_type_cotisation(cdtypecotisation integer DEFAULT NULL) RETURNS integer
LANGUAGE sql STABLE AS $$ SELECT count(*)::integer FROM dbo.fac_compl_cotisation c WHERE c.cdtypecotisation = $1 $$;
CREATE FUNCTION dbo.sp_get_fac_type_cotisation_detail_cdvol(idtypecotisationdetailcoupdurvolaille integer DEFAULT NULL) RETURNS SETOF dbo.fac_type_cotisation_detail_cdvol
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_type_cotisation_detail_cdvol x WHERE x.idtypecotisationdetailcoupdurvolaille = $1 $$;
CREATE FUNCTION dbo.sp_getcol_fac_type_cotisation_detail_cdvol(cdtypecotisation integer DEFAULT NULL) RETURNS SETOF dbo.fac_type_cotisation_detail_cdvol
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_type_cotisation_detail_cdvol x WHERE x.cdtypecotisation = $1 ORDER BY x.idtypecotisationdetailcoupdurvolaille $$;

-- ---------------------------------------------------------------- read procedures: compta list versions
CREATE FUNCTION dbo.sp_get_fac_version_liste_compta(idversion integer DEFAULT NULL) RETURNS SETOF dbo.fac_version_liste_compta
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_version_liste_compta x WHERE x.idversion = $1 $$;
CREATE FUNCTION dbo.sp_get_fac_version_liste_compta_typecotisationversion(cdtypecotisation integer DEFAULT NULL, numversion smallint DEFAULT NULL) RETURNS SETOF dbo.fac_version_liste_compta
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_version_liste_compta x WHERE x.cdtypecotisation = $1 AND x.numversion = $2 $$;
CREATE FUNCTION dbo.sp_getcol_fac_version_liste_compta(cdtypecotisation integer DEFAULT NULL) RETURNS SETOF dbo.fac_version_liste_compta
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_version_liste_compta x WHERE x.cdtypecotisation = $1 ORDER BY x.numversion $$;
CREATE FUNCTION dbo.sp_getmax_fac_version_liste_compta(cdtypecotisation integer DEFAULT NULL) RETURNS integer
LANGUAGE sql STABLE AS $$ SELECT coalesce(max(x.numversion), 0)::integer FROM dbo.fac_version_liste_compta x WHERE x.cdtypecotisation = $1 $$;

-- ---------------------------------------------------------------- read procedures: contributions
CREATE FUNCTION dbo.sp_get_fac_compl_cotisation(idcomplcotisation integer DEFAULT NULL) RETURNS SETOF dbo.fac_compl_cotisation
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_compl_cotisation x WHERE x.idcomplcotisation = $1 $$;
CREATE FUNCTION dbo.sp_get_fac_compl_cotisation_tierstycot(numerotiers text DEFAULT NULL, cdtypecotisation integer DEFAULT NULL) RETURNS SETOF dbo.fac_compl_cotisation
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_compl_cotisation x WHERE x.numerotiers = $1 AND x.cdtypecotisation = $2 ORDER BY x.idcomplcotisation LIMIT 1 $$;
CREATE FUNCTION dbo.sp_getcol_fac_compl_cotisation_tiers(numerotiers text DEFAULT NULL, typetiers integer DEFAULT NULL) RETURNS SETOF dbo.fac_compl_cotisation
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_compl_cotisation x WHERE x.numerotiers = $1 AND x.typetiers = $2 ORDER BY x.cdannee DESC, x.idcomplcotisation $$;
-- Contributions whose invoice has a payment on the slip.
CREATE FUNCTION dbo.sp_getcol_fac_compl_cotisation_bordereau(cdbordereau integer DEFAULT NULL) RETURNS SETOF dbo.fac_compl_cotisation
LANGUAGE sql STABLE AS $$
    SELECT x.* FROM dbo.fac_compl_cotisation x
     WHERE EXISTS (SELECT 1 FROM dbo.fac_facture f JOIN dbo.fac_paiement p ON p.cdfacture = f.idfacture
                    WHERE f.cdcomplcotisation = x.idcomplcotisation AND p.cdbordereau = $1)
     ORDER BY x.idcomplcotisation $$;
CREATE FUNCTION dbo.sp_getcol_fac_compl_cotisation_organismeannee(cdorganisme text DEFAULT NULL, cdannee text DEFAULT NULL) RETURNS SETOF dbo.fac_compl_cotisation
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_compl_cotisation x WHERE trim(x.cdorganisme) = trim($1) AND x.cdannee = $2 ORDER BY x.idcomplcotisation $$;
CREATE FUNCTION dbo.sp_getcol_fac_compl_cotisation_typecotisation(cdtypecotisation integer DEFAULT NULL) RETURNS SETOF dbo.fac_compl_cotisation
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_compl_cotisation x WHERE x.cdtypecotisation = $1 ORDER BY x.idcomplcotisation $$;
CREATE FUNCTION dbo.sp_getcol_fac_compl_cotisation_transfertdetteatm(cdtransfertdetteatm integer DEFAULT NULL) RETURNS SETOF dbo.fac_compl_cotisation
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_compl_cotisation x WHERE x.cdtransfertdetteatm = $1 ORDER BY x.idcomplcotisation $$;
-- Contributions of a type not yet transferred to the ATM, whose invoice is not cancelled and still has something
-- to pay; @TestTitre/@EstTitre: the invoice has (or has not) a Muse title.
CREATE FUNCTION dbo.sp_getcol_fac_compl_cotisation_encoursfortransfertdetteatm(cdtypecotisation integer DEFAULT NULL, testtitre boolean DEFAULT false,
    esttitre boolean DEFAULT false) RETURNS SETOF dbo.fac_compl_cotisation
LANGUAGE sql STABLE AS $$
    SELECT x.* FROM dbo.fac_compl_cotisation x JOIN dbo.fac_facture f ON f.cdcomplcotisation = x.idcomplcotisation
     WHERE x.cdtypecotisation = $1 AND x.cdtransfertdetteatm IS NULL AND x.cdcomplcotistrfatm IS NULL
       AND NOT coalesce(f.annule, false) AND f.resteapayer <> 0
       AND (NOT $2 OR (f.cdmusetitre IS NOT NULL) = $3)
     ORDER BY x.numerotiers, x.idcomplcotisation $$;
-- Multi-criteria search. Tri-state filters come as pairs @TestX/@EstX; @CdTypeCotisation -1 is every type;
-- @Departement is a LIKE pattern on the tiers number (its first two digits are the department); the Adh*
-- flags keep the contributions of the membership categories HCP, CPL, CPV and CPLV (other categories are
-- always kept).
CREATE FUNCTION dbo.sp_getcol_fac_compl_cotisation(annee text DEFAULT NULL, cdtypecotisation integer DEFAULT -1, departement text DEFAULT '%',
    testmiseenfact boolean DEFAULT false, estmiseenfact boolean DEFAULT false, testdemandefact boolean DEFAULT false,
    estdemandefact boolean DEFAULT false, testannule boolean DEFAULT false, estannule boolean DEFAULT false,
    testpaye boolean DEFAULT false, estpaye boolean DEFAULT false, adhhcp boolean DEFAULT true, adhcpl boolean DEFAULT true,
    adhcpv boolean DEFAULT true, adhcplv boolean DEFAULT true) RETURNS SETOF dbo.fac_compl_cotisation
LANGUAGE sql STABLE AS $$
    SELECT x.* FROM dbo.fac_compl_cotisation x LEFT JOIN dbo.fac_facture f ON f.cdcomplcotisation = x.idcomplcotisation
     WHERE x.cdannee = $1 AND ($2 = -1 OR x.cdtypecotisation = $2)
       AND x.numerotiers LIKE coalesce($3, '%')
       AND (NOT $4 OR (f.dtmiseenfact IS NOT NULL) = $5)
       AND (NOT $6 OR (f.cddemandefact IS NOT NULL) = $7)
       AND (NOT $8 OR coalesce(f.annule, false) = $9)
       AND (NOT $10 OR (f.idfacture IS NOT NULL AND f.resteapayer = 0 AND f.totalttc <> 0) = $11)
       AND CASE upper(trim(coalesce(x.categorie, '')))
             WHEN 'HCP' THEN $12 WHEN 'CPL' THEN $13 WHEN 'CPV' THEN $14 WHEN 'CPLV' THEN $15 ELSE true END
     ORDER BY x.numerotiers, x.idcomplcotisation $$;
-- Contributions of a type for a mass edition, at most @MaxTiers of them (0: no limit). @Mode follows
-- UIWorkers.ModeRechercheMasse: 1 all, 2 invoices (F), 3 direct debits (P), 4 invoices and debits with a Muse title,
-- 5 debits with a title, 6 debits without a title; cancelled invoices are left out. @idEdit is the letter model
-- (not a filter here).
CREATE FUNCTION dbo.sp_cherche_edit_masse_cotisation(maxtiers integer DEFAULT 0, idedit integer DEFAULT NULL, cdannee text DEFAULT NULL,
    departement text DEFAULT '%', adhcpl boolean DEFAULT true, adhcpv boolean DEFAULT true, adhhcp boolean DEFAULT true,
    adhcplv boolean DEFAULT true, cdtypecotisation integer DEFAULT NULL, mode integer DEFAULT 1) RETURNS SETOF dbo.fac_compl_cotisation
LANGUAGE sql STABLE AS $$
    SELECT x.* FROM dbo.fac_compl_cotisation x JOIN dbo.fac_facture f ON f.cdcomplcotisation = x.idcomplcotisation
     WHERE x.cdtypecotisation = $9 AND x.cdannee = trim($3) AND x.numerotiers LIKE coalesce($4, '%')
       AND NOT coalesce(f.annule, false)
       AND CASE upper(trim(coalesce(x.categorie, '')))
             WHEN 'CPL' THEN $5 WHEN 'CPV' THEN $6 WHEN 'HCP' THEN $7 WHEN 'CPLV' THEN $8 ELSE true END
       AND CASE $10
             WHEN 2 THEN f.typefacture = 'F'
             WHEN 3 THEN f.typefacture = 'P'
             WHEN 4 THEN f.typefacture = 'F' OR (f.typefacture = 'P' AND f.cdmusetitre IS NOT NULL)
             WHEN 5 THEN f.typefacture = 'P' AND f.cdmusetitre IS NOT NULL
             WHEN 6 THEN f.typefacture = 'P' AND f.cdmusetitre IS NULL
             ELSE true END
     ORDER BY x.numerotiers, x.idcomplcotisation
     LIMIT CASE WHEN coalesce($1, 0) > 0 THEN $1 END $$;
-- Bovine contributions of a type checked against the movements extracted for them: four tri-state pairs on the
-- cancelled invoice, the billing of movements, the paper movements and the electronic ones.
CREATE FUNCTION dbo.sp_verif_cotisation_bovine_extraite_mvtbovins(cdtypecotisation integer DEFAULT NULL, testfactannule boolean DEFAULT false,
    avecfactannule boolean DEFAULT false, testfactmvt boolean DEFAULT false, avecfactmvt boolean DEFAULT false,
    testmvtpapier boolean DEFAULT false, avecmvtpapier boolean DEFAULT false, testmvtelec boolean DEFAULT false,
    avecmvtelec boolean DEFAULT false) RETURNS SETOF dbo.fac_compl_cotisation
LANGUAGE sql STABLE AS $$
    SELECT x.* FROM dbo.fac_compl_cotisation x
      JOIN dbo.fac_type_cotisation t ON t.idtypecotisation = x.cdtypecotisation
      LEFT JOIN dbo.fac_facture f ON f.cdcomplcotisation = x.idcomplcotisation
     WHERE x.cdtypecotisation = $1 AND trim(t.espece) = 'BO'
       AND (NOT $2 OR coalesce(f.annule, false) = $3)
       AND (NOT $4 OR (coalesce(x.avecfactmouvements, 0) <> 0) = $5)
       AND (NOT $6 OR (coalesce(x.nbmvtpapier, 0) > 0) = $7)
       AND (NOT $8 OR (coalesce(x.nbmvtelectronique, 0) > 0) = $9)
     ORDER BY x.numerotiers, x.idcomplcotisation $$;

-- ---------------------------------------------------------------- read procedures: poultry details
CREATE FUNCTION dbo.sp_get_fac_compl_cotisation_volailles(idcomplcotisvolaille integer DEFAULT NULL) RETURNS SETOF dbo.fac_compl_cotisation_volailles
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_compl_cotisation_volailles x WHERE x.idcomplcotisvolaille = $1 $$;
CREATE FUNCTION dbo.sp_getcol_fac_compl_cotisation_volailles(cdcomplcotisation integer DEFAULT NULL) RETURNS SETOF dbo.fac_compl_cotisation_volailles
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_compl_cotisation_volailles x WHERE x.cdcomplcotisation = $1 ORDER BY x.dtdebperiode, x.idcomplcotisvolaille $$;
-- Other lines of the same contribution and poultry type whose period overlaps the given one.
CREATE FUNCTION dbo.sp_getchevauchement_fac_compl_cotisation_volailles(idcomplcotisvolaille integer DEFAULT NULL, typevolaille text DEFAULT NULL,
    dtdebperiode timestamp DEFAULT NULL, dtfinperiode timestamp DEFAULT NULL, cdcomplcotisation integer DEFAULT NULL) RETURNS integer
LANGUAGE sql STABLE AS $$
    SELECT count(*)::integer FROM dbo.fac_compl_cotisation_volailles x
     WHERE x.cdcomplcotisation = $5 AND trim(x.typevolaille) = trim($2) AND x.idcomplcotisvolaille <> coalesce($1, 0)
       AND x.dtdebperiode <= $4 AND x.dtfinperiode >= $3 $$;

-- ---------------------------------------------------------------- read procedures: orders
CREATE FUNCTION dbo.sp_get_fac_cde_commande_id(idcommande integer DEFAULT NULL) RETURNS SETOF dbo.fac_cde_commande
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_cde_commande x WHERE x.idcommande = $1 $$;
-- An order number is unique in a year among the organisations of one accounting set-up.
CREATE FUNCTION dbo.sp_get_fac_cde_commande_num(numcommande smallint DEFAULT NULL, cdannee text DEFAULT NULL, codecomptabilite text DEFAULT NULL) RETURNS SETOF dbo.fac_cde_commande
LANGUAGE sql STABLE AS $$
    SELECT x.* FROM dbo.fac_cde_commande x JOIN interservices.organisme o ON trim(o.cdorganisme) = trim(x.cdorganisme)
     WHERE x.numcommande = $1 AND x.cdannee = $2 AND o.cdcomptabilite = $3 ORDER BY x.idcommande LIMIT 1 $$;
CREATE FUNCTION dbo.sp_getcol_fac_cde_commande_tiers(typetiers integer DEFAULT NULL, numerotiers text DEFAULT NULL) RETURNS SETOF dbo.fac_cde_commande
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_cde_commande x WHERE trim(x.typetiers) = $1::text AND x.numerotiers = $2 ORDER BY x.cdannee DESC, x.numcommande $$;
CREATE FUNCTION dbo.sp_getcol_fac_cde_commande_anneetypeorganisme(cdannee text DEFAULT NULL, cdorganisme text DEFAULT NULL, typefacture text DEFAULT NULL) RETURNS SETOF dbo.fac_cde_commande
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_cde_commande x WHERE x.cdannee = $1 AND trim(x.cdorganisme) = trim($2) AND x.typefacture = $3 ORDER BY x.numcommande $$;
CREATE FUNCTION dbo.sp_getcol_fac_cde_commande_lot(cdlotcommandes integer DEFAULT NULL) RETURNS SETOF dbo.fac_cde_commande
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_cde_commande x WHERE x.cdlotcommandes = $1 ORDER BY x.numcommande $$;
-- Orders whose invoice belongs to the payment batch.
CREATE FUNCTION dbo.sp_getcol_fac_cde_commande_lotpaiements(cdlotpaiements integer DEFAULT NULL) RETURNS SETOF dbo.fac_cde_commande
LANGUAGE sql STABLE AS $$
    SELECT x.* FROM dbo.fac_cde_commande x JOIN dbo.fac_facture f ON f.cdcommande = x.idcommande
     WHERE f.cdlotpaiements = $1 ORDER BY f.ordrelotpaiements, x.numcommande $$;
-- Orders of a prestation category, organisation and year not yet in a batch, of the invoice types asked for
-- (F invoice, R receipt, P direct debit, G free, O Octagri), whose invoice is not cancelled; @Departement is a
-- LIKE pattern on the tiers number.
CREATE FUNCTION dbo.sp_getcol_fac_cde_commande_encoursforlotcde(cdcategorie text DEFAULT NULL, cdorganisme text DEFAULT NULL, cdannee text DEFAULT NULL,
    avecfacture boolean DEFAULT false, avecrecu boolean DEFAULT false, avecprelevement boolean DEFAULT false, avecgratuit boolean DEFAULT false,
    avecoctagri boolean DEFAULT false, departement text DEFAULT '%') RETURNS SETOF dbo.fac_cde_commande
LANGUAGE sql STABLE AS $$
    SELECT x.* FROM dbo.fac_cde_commande x
      JOIN dbo.fac_prestations p ON p.idprestation = x.cdprestation
      LEFT JOIN dbo.fac_facture f ON f.cdcommande = x.idcommande
     WHERE trim(p.cdcategorie) = trim($1) AND trim(x.cdorganisme) = trim($2) AND x.cdannee = $3 AND x.cdlotcommandes IS NULL
       AND NOT coalesce(f.annule, false)
       AND ((x.typefacture = 'F' AND $4) OR (x.typefacture = 'R' AND $5) OR (x.typefacture = 'P' AND $6)
            OR (x.typefacture = 'G' AND $7) OR (x.typefacture = 'O' AND $8))
       AND x.numerotiers LIKE coalesce($9, '%')
     ORDER BY x.numcommande $$;
