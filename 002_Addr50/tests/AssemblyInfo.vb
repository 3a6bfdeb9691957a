' The dialogs share one display and the module state (locales, registry root) is global.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
