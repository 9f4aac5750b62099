' The tests share the process's logger, console input, settings file and loopback ports: one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
