' Windows and the working folder are shared by the whole process, so tests run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
