/*
 * Exposes the status code string "500" as a shared read-only default.
 */
namespace Licensing
{
	internal class DefaultValues
	{
		protected internal static readonly string ServerErrorCode = "500";
	}
}
