/*
 * Numbers its members from 1, so default(ItemKind), which is 0, matches none.
 */
namespace nsoftware.core {
	public enum ItemKind {
		First = 1,
		Second = 2,
		Third = 3,
		Fourth = 4,
		Fifth = 5,
	}
}
