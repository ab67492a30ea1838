' The tests share the program's globals, its default forms and the ToolSaver database: run them one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
