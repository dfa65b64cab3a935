/*
 * Integer codes shared by the JSON node classes: node kinds 0 to 2 and value kinds 0 to 4, each
 * group followed by an exclusive limit.
 */
namespace Licensing
{
	internal class JsonConstants {
		public static int ElementNodeKind	= 0;
		public static int ObjectNodeKind	= 1;
		public static int ArrayNodeKind	= 2;
		public static int NodeKindLimit	= 3;

		public static int NoneValueKind	= 0;
		public static int StringValueKind	= 1;
		public static int NumberValueKind	= 2;
		public static int BooleanValueKind	= 3;
		public static int NullValueKind	= 4;
		public static int ValueKindLimit	= 5;
	}
}
