// The add-in keeps its state in statics (ExtApp.thisApp, the solve log, GarbeRenXml's data access),
// as it runs on Revit's one UI thread, and the Revit stand-in keeps one active document: the tests run one at a time.
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]
