' Tests run one at a time: under Mono, a socat that one test starts or stops (SocatPty) can hold up
' the asynchronous socket connects of tests running beside it past the drivers' 1 s timeout.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
