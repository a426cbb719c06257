/*
 * Edits an ordered list of file name segments held by the service, in which free text segments
 * alternate with inserted blocks. ValidateItems restores that layout (text at even indices, blocks
 * at odd ones, text at both ends), and AddBlock, RemoveBlock and the key handler all depend on it.
 * Toggling one of the per-block items created in WrapItems adds or removes that block and then
 * revalidates the list. Keyboard and text events from the view edit the list in place. Enter on a
 * mutable block swaps it for an editable text copy until ExitEditing puts the original back with
 * the edited content.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using Caliburn.Micro;
using P1WindowsFoundation.Resources.CustomControls;
using P1WindowsFoundation.FileNameBuilder;
using P1WindowsFoundation.FileNameBuilder.Segments;

namespace InSight.TokenPathBuildingService.Ui
{
    /// <summary>
    /// All wrapped block view models stay active at the same time under this conductor.
    /// </summary>
    class FileNameBuildingViewModel
        : Conductor<FileNameBuildingBlockViewModel>.Collection.AllActive
    {
        private int _activeIndex;
        /// <summary>
        /// -1 means no item is being edited; InItemEditMode also needs _editingSegment to be set.
        /// </summary>
        private int _editingIndex = -1;
        /// <summary>
        /// Holds the original mutable block while its list slot holds an editable text copy;
        /// ExitEditing writes the edited text into it and reinserts it.
        /// </summary>
        private IMutableSegment? _editingSegment;
        /// <summary>
        /// Characters that TextAllowed rejects from typed input.
        /// </summary>
        private char[] _invalidCharacters;
        
        public FileNameBuildingViewModel(
            IFileNameBuildingService fileNameBuildingService,
            int itemsColumns
        )
        {
            // Starts from the characters the platform forbids in file names and adds the space;
            // SetInvalidCharacters can replace the set later.
            var invalidChars = Path.GetInvalidFileNameChars().ToList();
            invalidChars.Add(' ');
            SetInvalidCharacters(invalidChars.ToArray());
            
            Service = fileNameBuildingService;
            BlockList = Service.GetAllBlocks();
            ItemsColumns = itemsColumns;

            // Brings the service's building list into the text/block alternation before any
            // editing starts.
            ValidateItems();
            
            var blocks = Service.GetAllBlocks();
            if (blocks != null)
            {
                // Each block from GetAllBlocks gets its own toggleable item, numbered in order.
                WrapItems(blocks);
            } 
        }
        
        public int EditingIndex
        {
            get => _editingIndex;
            private set => Set(ref _editingIndex, value);
        }

        /// <summary>
        /// This property should be set before it's used. It's purpose is to map from
        /// item index to cursor index in text box of the same item index.
        /// The param passed in and int is item index
        /// </summary>
        public Func<int, int>? GetItemCaretIndexFunc { get; set; }

        public int ActiveIndex
        {
            get => _activeIndex;
            set => Set(ref _activeIndex, value);
        }

        public int ItemsColumns { get; }

        public IReadOnlyCollection<ISegment> BlockList { get; }

        public Action? GenerateTextAction { get; set; }

        public IFileNameBuildingService Service { get; set; }

        public void OnPreviewKeyDown(KeyEventArgs e)
        {
            // An index outside the building list leaves the key unhandled.
            var activeIndex = ActiveIndex;
            var buildingList = Service.BuildingList;
            if ((activeIndex < 0) || (activeIndex >= buildingList.Count))
            {
                return;
            }

            // Tab stays unhandled so focus can move as usual.
            if (e.Key == Key.Tab)
            {
                return;
            }

            // While editing, only Enter and Escape are acted on; other keys go unhandled so the
            // text box receives them.
            if (InItemEditMode())
            {
                if (e.Key is Key.Enter or Key.Escape)
                {
                    ExitEditing();
                }
                return;
            }

            var activeItem = buildingList[activeIndex];
            // Experimental quick text editing on block item
            if (activeItem is FreeTextSegment<IProcessImageParams>)
            {
                // Backspace at the start of a text segment deletes the block before it: with
                // [text, A, text] and the caret at 0 in index 2, A at index 1 is removed and the
                // two texts merge.
                if (e.Key == Key.Back)
                {
                    if (GetItemCaretIndexFunc!(activeIndex) == 0)
                    {
                        if (activeIndex > 0)    // Switch to previous item
                        {
                            --activeIndex;
                            activeItem = buildingList[activeIndex];
                            RemoveBlock(activeItem);
                            e.Handled = true;
                        }
                    }
                }
                else if (e.Key == Key.Delete)
                {
                    // Delete removes the block after the text only when the caret sits at the end,
                    // measured by DisplayName length.
                    if (GetItemCaretIndexFunc!(activeIndex) == activeItem.DisplayName!.Length)
                    {
                        if ((activeIndex + 1) < buildingList.Count)    // Switch to next item
                        {
                            ++activeIndex;
                            activeItem = buildingList[activeIndex];
                            RemoveBlock(activeItem);
                            e.Handled = true;
                        }
                    }
                }

                // Other keys in a text segment stay unhandled and edit the text normally.
                return;
            }

            // For an active block, every key is marked handled below, so typing cannot change the
            // block's text.
            switch (e.Key)
            {
                case Key.Left:
                    // Moves are clamped: Left at 0 stays at 0, and Right at the last index stays
                    // there.
                    ActiveIndex = Math.Max(0, ActiveIndex - 1);
                    break;
                case Key.Right:
                    ActiveIndex = Math.Min(buildingList.Count - 1, ActiveIndex + 1);
                    break;
                case Key.Back:
                case Key.Delete:
                    RemoveBlock(activeItem);
                    break;
                case Key.Enter:
                    // Only mutable blocks open for editing; on other blocks Enter just consumes
                    // the key.
                    if (activeItem is IMutableSegment mutableSegment)
                    {
                        EnterEditing(mutableSegment);
                    }
                    break;
            }

            e.Handled = true;
        }

        public void OnItemTextChanged(ItemTextChangedRoutedEventArgs e)
        {
            var buildingList = Service.BuildingList;
            bool isHandled = false;
            List<ISegment> nonMutableSegmentsToRemove = new List<ISegment>();
            // A single out-of-range index, or a change outside the item being edited, ends the
            // whole call with no event raised and no collected block removed.
            foreach (ItemTextChange change in e.Changes)
            {
                var activeIndex = change.ActiveIndex;
                if ((activeIndex < 0) || (activeIndex >= buildingList.Count))
                {
                    return;
                }

                if (InItemEditMode() && (activeIndex != EditingIndex))
                {
                    return;
                }

                ISegment activeItem = buildingList[activeIndex];

                var textSegment = activeItem as FreeTextSegment<IProcessImageParams>;
                // Blocks take no text edits; a removal that covers one means the block itself
                // should go.
                if (textSegment == null)
                {
                    if (change.RemovedLength > 0)
                    {
                        // If the removed length is not 0, this means a previous editable segment was deleted
                        nonMutableSegmentsToRemove.Add(activeItem);
                        isHandled = true;
                    }
                    continue;
                }

                isHandled |= ApplyTextChange(textSegment, change);
            }

            // A MutableSegment was modified and contains a pending deleted segment
            foreach (ISegment nonMutableSegment in nonMutableSegmentsToRemove)
            {
                // Removal waits until after the loop so the indices of later changes still match
                // the list the view reported on.
                RemoveBlock(nonMutableSegment);
            }

            // Listeners and the generated text are refreshed once per batch, and only if some
            // change took effect.
            if (isHandled)
            {
                Service.RaiseBuildingListChangedEvent();
                GenerateTextAction?.Invoke();
            }
        }

        public void OnLostFocus()
        {
            if (InItemEditMode())
            {
                ExitEditing();
            }
        }

        public void OnPreviewTextInput(TextCompositionEventArgs e)
        {
            // Setting Handled blocks the whole input when any of its characters is invalid.
            e.Handled = !TextAllowed(e.Text);
        }

        public void OnActiveItemChanged(ActiveItemChangedRoutedEventArgs e)
        {
            var activeIndex = e.ActiveIndex;
            // Stored even when out of range; OnPreviewKeyDown then ignores keys until a valid
            // index arrives.
            ActiveIndex = activeIndex;

            var buildingList = Service.BuildingList;

            if (activeIndex >= buildingList.Count || activeIndex < 0)
               return;

            var activeItem = buildingList[activeIndex];
            // Blocks are selected whole so they act as single units, while text segments keep a
            // normal caret.
            e.SelectBlock = !(activeItem is FreeTextSegment<IProcessImageParams>);
        }
        
        public void SetInvalidCharacters(char[] invalidCharacters)
        {
            _invalidCharacters = invalidCharacters;
        }
        
        private void WrapItems(IEnumerable<ISegment> models)
        {
            var itemIndex = 0;
            foreach(var model in models)
            {
                var item = new FileNameBuildingBlockViewModel(model);
                item.Index = itemIndex++;
                item.Toggled += OnItemToggled;

                Items.Add(item);
            }
        }

        private void OnItemToggled(ISegment block)
        {
            // IsInUse decides the direction: a block in use is removed, an unused one is inserted
            // at the caret.
            if (block.IsInUse)
            {
                RemoveBlock(block);
            }
            else
            {
                AddBlock(block);
            }

            // AddBlock and RemoveBlock can leave adjacent or missing text segments, which this
            // repairs.
            ValidateItems();
        }

        private bool TextAllowed(string text)
        {
            foreach (char c in text)
            {
                if (_invalidCharacters.Contains(c))
                {
                    return false;
                }
            }

            return true;
        }

        private bool InItemEditMode()
        {
            // Both conditions are needed, because EnterEditing sets the index before the segment
            // and ExitEditing clears them in the other order.
            return (_editingSegment != null) && (EditingIndex >= 0);
        }

        private bool ApplyTextChange(IMutableSegment textSegment, ItemTextChange change)
        {
            string? originalContent = textSegment.MutableContent;
            // A negative offset or null content leaves the segment untouched and reports no
            // change.
            if ((change.LocalOffset < 0) || (originalContent == null))
            {
                return false;
            }

            bool isChanged = false;
            // Removal followed by insertion at the same offset acts as a replacement: "abcd" with
            // offset 1, removed length 2 and added "X" becomes "ad" and then "aXd".
            if ((change.RemovedLength > 0) && (change.LocalOffset + change.RemovedLength <= originalContent.Length))
            {
                textSegment.MutableContent = originalContent.Remove(change.LocalOffset, change.RemovedLength);
                isChanged = true;
            }

            if ((string.IsNullOrEmpty(change.AddedText) == false) && (change.LocalOffset <= originalContent.Length))
            {
                // Insertion works on whatever content is left after any removal.
                textSegment.MutableContent = (textSegment.MutableContent ?? originalContent).Insert(change.LocalOffset, change.AddedText);
                isChanged = true;
            }
            return isChanged;
        }

        private void AddBlock(ISegment item)
        {
            var buildingList = Service.BuildingList;

            // Stays empty when nothing is active, so the text segment added below is empty.
            var secondHalf = "";
            var activeIndex = ActiveIndex;
            if (ActiveIndex >= 0)
            {
                //if active segment is MutableSegment split it in two (first and second half) and add an editable segment between them, with the given item

                int caretIndex;
                caretIndex = GetItemCaretIndexFunc!(activeIndex);
                var firstSegment = buildingList[activeIndex] as FreeTextSegment<IProcessImageParams>;
                // An active block is not split; the text segment after it, which the alternation
                // guarantees, is split at its start instead.
                if (firstSegment == null)
                {
                    firstSegment = buildingList[++activeIndex] as FreeTextSegment<IProcessImageParams>;
                    caretIndex = 0;
                }

                var existingText = firstSegment!.MutableContent;

                // Example: "abcd" with the caret at 2 keeps "ab" here and moves "cd" to
                // secondHalf, and the insertion point becomes the slot after the split segment.
                firstSegment.MutableContent = existingText!.Substring(0, caretIndex);
                secondHalf = existingText.Substring(caretIndex, existingText.Length - caretIndex);
                activeIndex++;
            }
            // Text is added first and the block second at the same index, so when the service
            // inserts at that position the block lands between the two halves: [ab], [block],
            // [cd].
            Service.AddBlock(new FreeTextSegment<IProcessImageParams>{MutableContent = secondHalf}, Math.Max(activeIndex, 0));
            Service.AddBlock(item, Math.Max(activeIndex, 0));
            item.IsInUse = true;
        }

        private void RemoveBlock(ISegment item)
        {
            var buildingList = Service.BuildingList;

            // The alternation puts a text segment on each side of a block, and the neighbours read
            // at index - 1 and index + 1 rely on that.
            var index = buildingList.IndexOf(item);
            if (index < 0)
            {
                // Abnormal case
                item.IsInUse = false;
                return;
            }

            var firstSegment = buildingList[index - 1] as FreeTextSegment<IProcessImageParams>;
            var secondSegment = buildingList[index + 1] as FreeTextSegment<IProcessImageParams>;
            // The following text is appended to the preceding one, so "ab" and "cd" give "abcd"
            // before the block and the following text leave the list.
            firstSegment!.MutableContent += secondSegment!.MutableContent!;
            buildingList.RemoveAt(index);  // Remove the FileNameSegment
            item.IsInUse = false;
            // After the first RemoveAt the following text has shifted down to index, so the same
            // index removes it.
            buildingList.RemoveAt(index);  // Remove the second segment
        }

        private void ValidateItems()
        {
            var buildingList = Service.BuildingList;

            //"Empty" or "0-length" segments/blocks are no longer removed from the BuildingList. They are saved
            //as IsInUse = true and consolidated with other text segments when displayed or when the ExampleString
            //is updated. This way the text cursor doesn't "jump" around as the text value is changed from outside 
            //influences (Process Options, Output dialog, File name timestamp thread, etc)
            var firstBlock = buildingList.FirstOrDefault() as FreeTextSegment<IProcessImageParams>;
                
            // The list must start with a text segment; an empty list ends up as one empty text
            // segment.
            if (firstBlock == null)
            {
                firstBlock = new FreeTextSegment<IProcessImageParams>();
                buildingList.Insert(0, firstBlock);
            }

            const int stride = 1;
            var nextIndex = stride;
            var nextBlock = buildingList.Count > nextIndex ? buildingList[nextIndex] : null;
            while (nextBlock != null)
            {
                if (nextBlock is FreeTextSegment<IProcessImageParams>)
                {
                    //if there are multiple consecutive FreeText blocks, consolidate them.
                    //this.RemoveBlock() calls result in extra/redundant/duplicate FreeType blocks
                    firstBlock.MutableContent += (nextBlock as FreeTextSegment<IProcessImageParams>)!.MutableContent!;
                    // After the removal the next item shifts into nextIndex, so it is re-read
                    // without advancing.
                    buildingList.Remove(nextBlock);
                    nextBlock = buildingList.Count > nextIndex ? buildingList[nextIndex] : null;
                    continue;
                }

                // A block sits at this odd index; step to the even slot after it, which must hold
                // text.
                nextIndex += stride;
                firstBlock = buildingList.Count > nextIndex
                    ? buildingList[nextIndex] as FreeTextSegment<IProcessImageParams>
                    : null;

                if (firstBlock == null)
                {
                    firstBlock = new FreeTextSegment<IProcessImageParams>();
                    // Example: [A, B] becomes [text, A, text, B, text], with a text inserted
                    // before each block that lacks one and after the last block.
                    buildingList.Insert(nextIndex, firstBlock);
                }

                nextIndex += stride;
                nextBlock = buildingList.Count > nextIndex ? buildingList[nextIndex] : null;
            }
        }

        private async void ExitEditing()
        {
            var buildingList = Service.BuildingList;

            // If the list no longer reaches EditingIndex, the original block is not put back.
            if (EditingIndex < buildingList.Count)
            {
                // The slot holds the text segment inserted by EnterEditing, cast to read its
                // edited content.
                var textSegment = (FreeTextSegment<IProcessImageParams>)buildingList[EditingIndex];
                _editingSegment!.MutableContent = textSegment.MutableContent;  // Restore back the editing segment
                buildingList.RemoveAt(EditingIndex);
                buildingList.Insert(EditingIndex, _editingSegment);
            }
            // Edit mode stays on for 50 ms after the swap before it is cleared; the method is
            // async void, so callers do not wait for it.
            await Task.Delay(50);
            
            _editingSegment = null;
            int itemIndex = EditingIndex;
            EditingIndex = -1;
            // Leaves the restored block active.
            ActiveIndex = itemIndex;
        }

        private async void EnterEditing(IMutableSegment item)
        {
            var buildingList = Service.BuildingList;
            int editingIndex = buildingList.IndexOf(item);
            // The block is replaced by a counter text segment with the same content, so plain text
            // is edited in its slot.
            buildingList.RemoveAt(editingIndex);  // Remove the editing segment
            buildingList.Insert(
                editingIndex, 
                new FreeTextCounterSegment<IProcessImageParams>() { MutableContent = item.MutableContent });
            
            // During this delay InItemEditMode is still false, because _editingSegment is set
            // last.
            await Task.Delay(50);

            ActiveIndex = editingIndex;
            EditingIndex = editingIndex;  // Delay set to make sure the item TextBox.Text is updated already
            _editingSegment = item;
        }
    }
}
