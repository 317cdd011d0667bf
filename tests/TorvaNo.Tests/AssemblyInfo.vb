' The stand-ins are found through process-wide settings, so tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
