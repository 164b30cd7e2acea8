' WinForms controls share one message queue under Mono: the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
