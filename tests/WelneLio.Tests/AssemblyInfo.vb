' The jobs share module-level state (Common.gsConn), so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
