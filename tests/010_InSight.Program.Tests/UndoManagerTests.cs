/*
 * Checks that recording an operation after an undo drops the undone operation. Only the new
 * operation stays in History, and the trace must not report a failed self-check.
 */
using InSight.Project;
using InSight.Undo;

namespace InSight.Program.Tests;

public class UndoManagerTests
{
    [Fact]
    public void NewOperationAfterAnUndoLeavesOnlyTheActiveOperationsInHistory()
    {
        var undoManager = new UndoManager();
        undoManager.AddOperation(new UndoableOperation("Remove images", new List<ImageData>()));
        // After this undo the first operation is no longer active, so adding a new operation must
        // discard it rather than keep it in History.
        undoManager.Undo();
        var removal = new UndoableOperation("Remove images", new List<ImageData>());
        undoManager.AddOperation(removal);

        Assert.Equal(new[] { removal }, undoManager.History);
        // The trace is expected to contain this failure text when the manager's internal checks
        // fail.
        Assert.DoesNotContain("TestOperations failed!", undoManager.GetOperationsTrace("Removed, undone, removed again"));
    }
}
