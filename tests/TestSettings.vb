Imports Xunit

' The test classes run one after another: several start servers, set process-wide environment
' variables (CHILKAT_HOSTMAP) or load native libraries under Mono.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
