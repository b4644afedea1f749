// The plug-in keeps one desktop (PrinoLioDesktop.instance), one host (ActApplication.Instance) and the
// SDK's static Configuration per process, so the test classes run one after another.
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]
