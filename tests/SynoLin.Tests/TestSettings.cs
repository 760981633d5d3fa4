// The tests drive devices on pseudo-terminals and share ports: they run one at a time.
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]
