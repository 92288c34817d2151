' The tests share the host's static state (GlobalData), so they run one after another.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
