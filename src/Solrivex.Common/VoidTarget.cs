/*
 * Declares a delegate type for parameterless methods that return nothing.
 */
namespace Solrivex.Common
{
	public delegate void VoidTarget();
}
