' The game keeps its sprites in a shared module, so tests that build a game run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
