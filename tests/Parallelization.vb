' Tests run one at a time: they share the program's globals, forms and database, and under Mono a socat
' that one test starts or stops (SocatPty) can hold up other tests' socket connects past their 1 s timeout.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
