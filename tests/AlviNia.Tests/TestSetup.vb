' Tests set the engines' shared licensed flags and use the one certificate store, so they run one
' at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
