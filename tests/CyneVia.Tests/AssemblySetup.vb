' The licence session and the main window are process-wide: the tests run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
