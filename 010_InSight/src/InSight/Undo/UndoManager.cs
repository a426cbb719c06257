/*
 * Tracks undoable image operations in two stores: a list of applied operations, whose last entry
 * is the next to undo, and a stack of undone operations that Redo pops. History is an observable
 * list holding both kinds for display. AddOperation, RemoveOperation and UndoOperationById update
 * it, while Undo and Redo leave it untouched. Ids come from one static counter shared by every
 * manager. GetOperationsTrace and TestOperations check that History lists applied operations, then
 * undone ones.
 */
using InSight.Project;
using P1Infrastructure.Localization;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading;

namespace InSight.Undo
{
    /// <summary>
    /// An operation name plus the images it affected. The manager assigns Id when the operation is
    /// added, and sets CanRedo while the operation sits on the redo stack.
    /// </summary>
    class UndoableOperation
    {
        public int Id { get; set; }

        public string Name { get; }

        public List<ImageData> Images { get; }

        public bool CanRedo { get; set; }

        public UndoableOperation(string operationName, List<ImageData> affectedImages)
        {
            Name = operationName;
            Images = affectedImages;
        }
    }

    class UndoManager
    {
        /// <summary>
        /// Display list of applied and undone operations together, so its count should equal
        /// operations plus undoneOperations; TestOperations checks this.
        /// </summary>
        public ObservableCollection<UndoableOperation> History;

        //  backing fields
        static int currId = 0;

        /// <summary>
        /// Applied operations in the order they were added or redone; the last one is what Undo
        /// takes.
        /// </summary>
        private List<UndoableOperation> operations;
        /// <summary>
        /// Undone operations with the newest on top; the stack is emptied whenever a new operation
        /// is added.
        /// </summary>
        private Stack<UndoableOperation> undoneOperations;

        public UndoManager()
        {
            History = new ObservableCollection<UndoableOperation>();
            operations = new List<UndoableOperation>();
            undoneOperations = new Stack<UndoableOperation>();
        }

        /// <summary>
        /// A new operation empties the redo stack and removes the undone entries from History.
        /// </summary>
        public void AddOperation(UndoableOperation operation)
        {
            //  generate id
            operation.Id = GetNextId();

            //  add op to list
            operations.Add(operation);

            //  add op to history
            History.Add(operation);

            //  clear redo stack
            foreach (UndoableOperation undone in undoneOperations)
            {
                // A new operation discards the redo branch, so the undone entries leave History as
                // well.
                History.Remove(undone);
            }
            undoneOperations.Clear();

            return;
        }

        /// <summary>
        /// Drops an applied operation by id from the list and from History. The redo stack is not
        /// searched, so an undone operation's id returns false.
        /// </summary>
        public bool RemoveOperation(int operationId)
        {
            //  find the operation
            UndoableOperation operation = operations.FirstOrDefault(op => op.Id == operationId);

            //  if we found an operation, remove it
            if (operation != null)
            {
                operations.Remove(operation);
                History.Remove(operation);
                return true;
            }

            return false;
        }

        /// <summary>
        /// Moves the most recent applied operation onto the redo stack and returns it for the
        /// caller to reverse. History keeps its position, and an empty list returns null.
        /// </summary>
        public UndoableOperation? Undo()
        {
            if (operations.Count == 0)
            {
                return null;
            }

            UndoableOperation? operationToUndo = operations.Last();

            operations.RemoveAt(operations.Count - 1);

            operationToUndo.CanRedo = true;
            undoneOperations.Push(operationToUndo);

            return operationToUndo;
        }

        /// <summary>
        /// Undoes an applied operation anywhere in the list, not only the latest, then moves it to
        /// the end of History so undone entries follow applied ones. Example: applied 1,2,3 and
        /// undo 2 leaves applied 1,3 and History 1,3,2.
        /// </summary>
        public UndoableOperation? UndoOperationById(int operationId)
        {
            //  look up operation
            UndoableOperation? operationToUndo = operations.FirstOrDefault(op => op.Id == operationId);

            if (operationToUndo != null)
            {
                operations.Remove(operationToUndo);

                operationToUndo.CanRedo = true;
                undoneOperations.Push(operationToUndo);

                //  move history
                UpdateHistoryListPosition(operationToUndo);

                return operationToUndo;
            }

            //  operation not found
            return null;
        }

        /// <summary>
        /// Pops the newest undone operation and appends it to the applied list without reordering
        /// History; returns null when nothing has been undone.
        /// </summary>
        public UndoableOperation? Redo()
        {
            if (undoneOperations.Count == 0)
            {
                return null;
            }

            //  take next operation to redo
            UndoableOperation? operationToRedo = undoneOperations.Pop();

            operationToRedo.CanRedo = false;

            //  put it back into list of operations
            operations.Add(operationToRedo);

            return operationToRedo;
        }

        /// <summary>
        /// Returns a new list, so callers cannot change the internal one, though they share the
        /// operation objects.
        /// </summary>
        public List<UndoableOperation> GetOperations()
        {
            return new List<UndoableOperation>(operations);
        }

        /// <summary>
        /// Writes one line per applied operation, then one per undone operation from the top of the
        /// stack down. A failure note is appended when TestOperations finds that History differs.
        /// </summary>
        public string GetOperationsTrace(string comment)
        {
            string text = comment + "\n";

            foreach (UndoableOperation operation in this.operations)
            {
                text += $"ID: {operation.Id}, Name: {operation.Name} AffectedObjects: {operation.Images.Count} CanRedo: {operation.CanRedo.ToString()}\n";
            }

            foreach (var operation in undoneOperations)
            {
                text += $"ID: {operation.Id}, Name: {operation.Name} AffectedObjects: {operation.Images.Count} CanRedo: {operation.CanRedo.ToString()}\n";
            }

            if (!TestOperations(comment, text))
            {
                text += "TestOperations failed!";
            }

            return text;
        }

        /// <summary>
        /// This function is to ensure the trace is consistent with the History
        /// </summary>
        /// <param name="operationsTrace"></param>
        /// <returns></returns>
        public bool TestOperations(string comment, string operationsTrace)
        {
            // A count mismatch already shows History has diverged, so the text comparison is
            // skipped.
            if (History.Count != (operations.Count + undoneOperations.Count))
            {
                return false;
            }

            string text = comment + "\n";
            foreach (UndoableOperation operation in this.History)
            {
                text += $"ID: {operation.Id}, Name: {operation.Name} AffectedObjects: {operation.Images.Count} CanRedo: {operation.CanRedo.ToString()}\n";
            }

            // Exact match required: History must list applied operations first, then undone ones
            // newest-first. Example: applied 1,3 and undone 2 passes only with History 1,3,2.
            if (String.Compare(operationsTrace, text) != 0)
            {
                return false;
            }

            return true;
        }

        #region helper functions

        /// <summary>
        /// If the operation has been redone, the operations and History
        /// have different order, after undo an operation, we want to move its position to the bottom of history
        /// </summary>
        private void UpdateHistoryListPosition(UndoableOperation operation)
        {
            if(operation == null)
            {
                return;
            }

            int indexInHistory = History.IndexOf(operation);
            // Nothing to move when the operation is already the last entry.
            if(indexInHistory < History.Count - 1)
            {
                //  index is not last, so move
                History.Move(indexInHistory, History.Count - 1);
            }
        }

        /// <summary>
        /// Atomic increment of the static counter, so ids start at 1 and stay unique across all
        /// managers and threads.
        /// </summary>
        private static int GetNextId()
        {
            return Interlocked.Increment(ref currId);
        }
        #endregion

    }
}
