// Stand-in for WSE 3.0's namespace Microsoft.Web.Services3.Messaging: the program uses nothing from
// it, but its C# files name it in a using directive, so the namespace must exist.
namespace Microsoft.Web.Services3.Messaging
{
	internal static class cNamespaceAnchor
	{
	}
}
