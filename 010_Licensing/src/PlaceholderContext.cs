/*
 * An empty internal class with no fields or methods.
 */
namespace Licensing
{
	internal class PlaceholderContext
	{
	}
}
