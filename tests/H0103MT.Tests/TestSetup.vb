' The tests share the program's globals and one database: no parallel runs.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
