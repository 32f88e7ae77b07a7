' The tests share the remote database and the service's port, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
