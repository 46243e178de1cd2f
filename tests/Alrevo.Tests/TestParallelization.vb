' Test classes run one after another: Mono's test host crashes now and then when several classes
' load the program's assemblies on parallel threads.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
