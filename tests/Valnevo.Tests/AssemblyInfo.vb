' The console keeps its state in modules and shared members: its tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
