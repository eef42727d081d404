/*
 * Numbers its members from 1, so the default value 0 names no ModeKind member.
 */
namespace nsoftware.core {
	public enum ModeKind {
		First = 1,
		Second = 2,
		Third = 3,
	}
}
