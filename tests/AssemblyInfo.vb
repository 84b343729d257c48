Imports Xunit

' The tests share one database and the module's shared caches: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
