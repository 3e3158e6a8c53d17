' Tests share process-wide state (trace listeners, registry, event log): run them one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
