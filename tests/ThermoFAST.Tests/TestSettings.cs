using Xunit;

// The calculation DLL holds one feed and one set of results for the whole process, so the tests
// take turns with it rather than run side by side.
[assembly: CollectionBehavior(DisableTestParallelization = true)]
