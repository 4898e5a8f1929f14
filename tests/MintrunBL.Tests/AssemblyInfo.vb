' The engine keeps module-level state and calls ChDir: its tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
