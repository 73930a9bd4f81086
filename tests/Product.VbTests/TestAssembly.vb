Imports Xunit

' Tests change process-wide state (current folder, registry, pipes): run them one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
