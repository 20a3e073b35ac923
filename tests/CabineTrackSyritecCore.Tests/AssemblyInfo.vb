' The tests share the loaded settings (App.Configuration), so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
