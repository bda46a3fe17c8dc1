' The game keeps its state in modules (settings, file caches, music), so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
