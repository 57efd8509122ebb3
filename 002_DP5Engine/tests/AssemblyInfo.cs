// The scanners are singletons over one open device: tests run one at a time.
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]
