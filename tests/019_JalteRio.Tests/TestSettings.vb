' Windows Forms under Mono is not safe to drive from two threads at once: the tests run one by one.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
