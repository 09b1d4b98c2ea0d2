// The test project (tests/Rules) evaluates rules through the internal RulesEngine.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Tests")]
