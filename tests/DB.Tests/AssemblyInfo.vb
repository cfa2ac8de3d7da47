' The library's state is Shared: its tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
