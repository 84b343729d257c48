-- The contribution type the example program bills (TypeCotisation 1), loaded after 90_example_data.sql: the
-- bovine identification contribution of the Chambre 67 for the 2026 campaign, prestation IPG, billing the tags
-- (reference BOUCLE, one per bovine: mode LB) and the CVO (reference CVOBOV, per UBE: mode CVOB).
INSERT INTO dbo.fac_type_cotisation (cdcampagne, espece, cdorganisme, cdprestation, tauxminremisenotifelectronique,
    avecremisenotifelectronique, minnbbovins, maxnbbovins, libelle, modeselection, departementselection, soustypecotisation,
    avecremboursementn98, franchiseremboursementn98, dtrechactifoc, onlyactifsdtjour, avecforfaitnotifelec, aveccotisationcpb,
    avecdoccircoc, avecforfaitelevagevolaille, avecdetailvolaille, avecfactbouclesn10, avecfactbouclesr2elec, nbbovinsarrondi,
    avecarticlefacultatif, codebarreversion, titrearticlefacultatif, cdtypecotistrfatm, cdorganismeprest, forcerdatevaleur,
    datevaleurforcee, usedtmisefact, aveccaissecoupdurvolaille, avecfactmouvements, avecfactbouclesnaisbov, avecfactbouclesr2,
    avecfactbouclesn98, avecfactbouclesr2conv, avecfactveauxcpb)
SELECT '26', 'BO', 'CA67 ', p.idprestation, NULL, false, NULL, NULL, 'Cotisation identification bovine 2026', 'LB', '67', 'IPG',
       false, NULL, NULL, false, false, false, false, false, false, false, false, false,
       false, 1, NULL, NULL, 'CA67 ', false, NULL, false, false, false, false, false, false, false, false
  FROM dbo.fac_prestations p WHERE p.cdorganisme = 'CA67 ' AND p.codeprestation = 'IPG';
INSERT INTO dbo.fac_type_cotisation_article (cdtypecotisation, cdorganisme, modedecompte, cdtarifarticle, quantitefixe, facultatif, facultatifactivedefaut)
SELECT t.idtypecotisation, 'CA67 ', m.mode, a.idtarifarticle, 0, false, false
  FROM dbo.fac_type_cotisation t
 CROSS JOIN (VALUES ('BOUCLE', 'LB'), ('CVOBOV', 'CVOB')) AS m(ref, mode)
  JOIN dbo.fac_tarif_article a ON a.cdorganisme = 'CA67 ' AND a.cdreference = m.ref
 WHERE t.cdorganisme = 'CA67 ' AND t.cdcampagne = '26' AND t.soustypecotisation = 'IPG'
 ORDER BY m.mode DESC;
