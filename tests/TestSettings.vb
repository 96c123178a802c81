' The program and the library keep shared state (globals, the media library), so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
