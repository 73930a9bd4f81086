using Xunit;

// Many tests change process-wide state (environment, current folder, Mono's registry and trust store): run them one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]
