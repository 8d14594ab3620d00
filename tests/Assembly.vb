' The library keeps its connection and log state in one module, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
