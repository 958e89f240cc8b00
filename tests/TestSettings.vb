' The program keeps its state in shared modules (settings, database connection), so the test
' classes run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
