/*
 * A view whose only control is the grid exposed as GridOperations.
 */
namespace CalmeFen.POS.Business.Interfaces.IViews
{
    public interface ILastOperationsView : IView
    {
        IGridView GridOperations { get; }
    }
}
