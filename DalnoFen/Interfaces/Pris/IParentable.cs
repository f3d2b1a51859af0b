/*
 * Gives an object an untyped, settable reference to its parent.
 */
namespace DalnoFen.Interfaces.Pris
{
    public interface IParentable
    {
        object Parent { get; set; }
    }
}
