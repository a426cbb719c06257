// RefreshWorkbookDialog.cs imports the namespace Insight.Utility, which no part declares and from
// which it uses nothing; it is declared here (empty) so that the import resolves.
namespace Insight.Utility
{
}
