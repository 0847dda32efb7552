' The tests share one Mono registry and the service's static download queue.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
