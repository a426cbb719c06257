/*
 * Backs the recipe-editing dialog. It mirrors the process recipe list of the UI configuration
 * event group into RecipeList and keeps one selected item. New, copy, delete, rename and import
 * requests go to ProcessRecipeManager, and the handlers never add to RecipeList themselves. The
 * list is rebuilt by Initialize when ProcessRecipeListChanged arrives through the dispatcher.
 * _selectorId carries the id of a recipe just created, copied or renamed so that the next rebuild
 * selects it. A change to the default output-file recipe first copies its output settings into
 * every default recipe and then rebuilds.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Text.Json;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;
using Caliburn.Micro;
using P1Infrastructure.DataEvents;
using P1Infrastructure.Localization;
using P1WindowsFoundation.FileNameBuilder;
using P1WindowsFoundation.FileNameBuilder.Segments;
using P1WindowsFoundation.KeyboardManager;
using System;
using System.Linq;
using System.Windows.Input;
using System.Windows.Threading;
using InSight.EventGroups;
using InSight.Process;
using P1WindowsFoundation.Window;

namespace InSight.UiMain.UiEditProcessRecipesDialog
{
  class EditProcessRecipesViewModel : Screen, IDataEventHandler
  {
    /// <summary>
    /// Client ids given to Subscribe; HandleDataEvent casts the incoming id back to this enum to
    /// choose the action.
    /// </summary>
    private enum EventId
    {
      kProcessRecipesChanged,
      kOutputFileRecipeChanged
    }

    public BindableCollection<ProcessRecipeItem> RecipeList { get; } = new BindableCollection<ProcessRecipeItem>();

    public int SelectedRecipeIndex
    {
      get => _selectedRecipeIndex;
      set
      {
        // Set stores and notifies the requested value, and only then is the field clamped into
        // range without a second notification. With 3 items a value of 5 becomes 2. With an empty
        // list 0 becomes -1 and then 0, and the selection is cleared and hidden.
        Set(ref _selectedRecipeIndex, value);
        if (value >= RecipeList.Count)
          _selectedRecipeIndex = RecipeList.Count - 1;
        if (_selectedRecipeIndex < 0)
          _selectedRecipeIndex = 0;
        if (RecipeList.Count > 0)
        {
          SelectedRecipeItem = RecipeList[_selectedRecipeIndex];
          IsSelectedRecipeVisible = true;
        }
        else
        {
          SelectedRecipeItem = null;
          IsSelectedRecipeVisible = false;
        }
      }
    }

    public ProcessRecipeItem SelectedRecipeItem
    {
      get => _selectedRecipeItem;
      set
      {
        // The name at selection time is kept so that Rename can tell whether it changed and Escape
        // can restore it; a null item leaves it null.
        _originalRecipeName = value?.Name;
        Set(ref _selectedRecipeItem, value);
      }
    }

    public bool IsSelectedRecipeVisible
    {
      get => _isSelectedRecipeVisible;
      set => Set(ref _isSelectedRecipeVisible, value);
    }

    public string WindowTitle
    {
      // The stored title is a lookup key, translated in the "Camera" section on every read.
      get => Strings.Lookup("Camera", _windowTitle);
      set => Set(ref _windowTitle, value);
    }

    public string OkText => Strings.Lookup("Camera", "OK");
    public string CancelText => Strings.Lookup("Camera", "Cancel");

    public string NameTitle { get; set; } = Strings.Lookup("Generic", "Name:");
    public string NewText { get; set; } = Strings.Lookup("Generic", "New");
    public string DeleteText { get; set; } = Strings.Lookup("Generic", "Delete");
    public string CopyText { get; set; } = Strings.Lookup("Generic", "Copy");
    public string ImportText { get; set; } = Strings.Lookup("Generic", "Import") + "..";
    public string ExportText { get; set; } = Strings.Lookup("Generic", "Export") + "..";
    public string ExportConvertConfigText { get; set; } = Strings.Lookup("Generic", "Export ConvertConfig") + "..";

    private string _windowTitle = "";
    private int _selectedRecipeIndex;
    private bool _isSelectedRecipeVisible;
    private ProcessRecipeItem _selectedRecipeItem;
    private string _originalRecipeName = string.Empty;
    /// <summary>
    /// Guid.Empty means no pending selection; New, Copy and Rename set it, and the next Initialize
    /// uses it once and resets it.
    /// </summary>
    private Guid _selectorId = Guid.Empty;
    private UiConfigurationEventGroup _uiConfigurationEventGroup;
    private ProcessRecipeManager _processRecipeManager;

    public EditProcessRecipesViewModel(ProcessRecipeManager processRecipeManager, UiConfigurationEventGroup uiConfigurationEventGroup,
      IPreviewKeyboardHandler keyboardHandler)
    {
      WindowTitle = "Edit Process Recipes";

      _uiConfigurationEventGroup = uiConfigurationEventGroup;
      _processRecipeManager = processRecipeManager;

      // Events are delivered through the dispatcher of the thread that constructs this view model,
      // at DataBind priority, and both subscriptions route to HandleDataEvent.
      var dispatcher = new DataEventDispatcher(this, Dispatcher.CurrentDispatcher, DispatcherPriority.DataBind);
      _uiConfigurationEventGroup.ProcessRecipeListChanged.Subscribe(dispatcher, (int)EventId.kProcessRecipesChanged);
      _uiConfigurationEventGroup.DefaultOutputFileRecipe.Subscribe(dispatcher, (int)EventId.kOutputFileRecipeChanged);
    }

    protected override void OnViewLoaded(object view)
    {
      if (view is Window window)
        WindowCornerHelper.ApplyRoundedCorners(window);

      base.OnViewLoaded(view);
    }

    /// <summary>
    /// Neither Cancel nor OK saves or reverts anything here; both only request that the window
    /// close.
    /// </summary>
    public void OnCancel()
    {
      TryCloseAsync();
    }

    public void OnOk()
    {
      TryCloseAsync();
    }

    public void OnExportRecipe()
    {
      
    }

    public void Initialize()
    {
      // Setting index 0 on the now empty list clears the selection until a matching recipe is
      // found during the rebuild.
      RecipeList.Clear();
      SelectedRecipeIndex = 0;
      int recipeIndex = 0;
      // The pending id from a recent new, copy or rename takes precedence; otherwise the group's
      // currently selected recipe is selected.
      Guid controlId = _selectorId;
      if (controlId == Guid.Empty)
        controlId = _uiConfigurationEventGroup.SelectedProcessRecipe.Data;
      _selectorId = Guid.Empty;

      foreach (var processRecipe in _uiConfigurationEventGroup.ProcessRecipeList)
      {
        try
        {
          // Each item receives a snapshot of all recipes and ValidateName; a recipe whose item
          // cannot be built is logged and left out.
          RecipeList.Add(new ProcessRecipeItem(processRecipe, OnRecipeUpdated, _uiConfigurationEventGroup.ProcessRecipeList.ToList(), ValidateName));
          if (processRecipe.Id == controlId)
            SelectedRecipeIndex = recipeIndex;
        }
        catch (Exception ex)
        {
          P1Infrastructure.Logging.Logger.LogWarning("Could not read saved recipe. " + ex.Message);
        }
        recipeIndex += 1;
      }
      foreach (var processRecipe in RecipeList)
      {
        // When the example name is nothing but the extension, the "[Img Name]" block is marked in
        // use and added to the name builder.
        if (processRecipe.Recipe.FileNameService.ExampleString == processRecipe.Recipe.FileNameService.ExampleFileNameExtension)
        {
          var imgNameSegment = processRecipe.Recipe.FileNameService.GetAllBlocks()
            .FirstOrDefault(i => (i.DisplayName == "[Img Name]"));
          processRecipe.Recipe.FileNameService.GetAllBlocks().FirstOrDefault(i => (i.DisplayName == "[Img Name]")).IsInUse = true;

          processRecipe.Recipe.FileNameService.AddBlock(imgNameSegment);
        }
        // Refreshes every item's example destination, including those whose blocks were just
        // changed.
        processRecipe.UpdateExampleDestination();
      }
 
    }
    
    public void HandleDataEvent(int clientId, DataEventBase dataEvent)
    {
      switch ((EventId)clientId)
      {
        case EventId.kProcessRecipesChanged:
          Initialize();
          break;
        case EventId.kOutputFileRecipeChanged:
          // UpdateDefaultRecipes edits the recipes of the current items, so it runs before
          // Initialize clears and rebuilds them.
          UpdateDefaultRecipes();
          Initialize();
          break;
      }
    }

    private void UpdateDefaultRecipes()
    {
      ProcessRecipe? outputFileRecipe = null;
      // An empty string means no default output recipe is set; otherwise the stored JSON is
      // deserialized, and a null result skips the copy.
      if (_uiConfigurationEventGroup.DefaultOutputFileRecipe.Data != string.Empty)
        outputFileRecipe = JsonSerializer.Deserialize<ProcessRecipe>(_uiConfigurationEventGroup.DefaultOutputFileRecipe.Data);
      if (outputFileRecipe != null)
      {
        foreach(var processRecipe in RecipeList )
        {
          if (processRecipe.Recipe.IsDefaultRecipe)
            ProcessRecipeManager.CopyOutputSettings(outputFileRecipe, processRecipe.Recipe);
        }
      }
    }

    /// <summary>
    /// Given to every item as its name check; the manager decides whether the name is unique.
    /// </summary>
    private bool ValidateName(ProcessRecipe recipe)
    {
      return _processRecipeManager.IsRecipeNameUnique(recipe);
    }

    private void OnImportRecipe()
    {
      _processRecipeManager.ImportRecipe();
    }

    public void OnNewRecipe()
    {
      // The new recipe takes the default output settings when some are stored. It is passed by
      // ref, so the Id remembered for reselection is the one the manager left in it.
      var recipe = new ProcessRecipe { Name = "New Process Recipe" };
      if (_uiConfigurationEventGroup.DefaultOutputFileRecipe.Data != string.Empty)
      {
        var outputFileRecipe = JsonSerializer.Deserialize<ProcessRecipe>(_uiConfigurationEventGroup.DefaultOutputFileRecipe.Data);
        if (outputFileRecipe != null)
          ProcessRecipeManager.CopyOutputSettings(outputFileRecipe, recipe);
      }
      _processRecipeManager.AddRecipe(ref recipe);
      _selectorId = recipe.Id;
    }
    
    public void OnCopyRecipe()
    {
      if (SelectedRecipeItem == null)
        return;
      // The copy is never marked as a default recipe, even when its source is one.
      var recipe = SelectedRecipeItem.Recipe.DeepCopy(null);
      recipe.IsDefaultRecipe = false;
      _processRecipeManager.AddRecipe(ref recipe);
      _selectorId = recipe.Id;
    }

    public void OnDeleteRecipe()
    {
      if (SelectedRecipeItem == null)
        return;
      // No _selectorId is set here, so the rebuild falls back to the group's selected recipe.
      _processRecipeManager.DeleteRecipe(SelectedRecipeItem.Recipe);
    }

    public void OnRecipeUpdated(ProcessRecipe recipe)
    {
       
    }
    
    /// <summary>
    /// Does nothing when the name equals the one at selection. When the manager refuses the rename,
    /// the old name is restored; when it accepts, the recipe stops being a default one. In both
    /// cases the recipe is reselected after the rebuild.
    /// </summary>
    private void Rename()
    {
      if (SelectedRecipeItem == null)
        return;
      if (SelectedRecipeItem.Name != _originalRecipeName)
      {
        if (!_processRecipeManager.RenameRecipe(SelectedRecipeItem.Recipe, _originalRecipeName, SelectedRecipeItem.Name))
          SelectedRecipeItem.Name = _originalRecipeName;
        else
          SelectedRecipeItem.Recipe.IsDefaultRecipe = false;
        _selectorId = SelectedRecipeItem.Recipe.Id;
      }
    }

    public void OnImport()
    {
      _processRecipeManager.ImportRecipe();
    }

    public void OnExport()
    {
      if (SelectedRecipeItem == null)
        return;
      _processRecipeManager.ExportRecipe(SelectedRecipeItem.Recipe);
    }
    
    public void OnExportConvertConfig()
    { 
       if (SelectedRecipeItem == null)
        return;
      var recipe = SelectedRecipeItem.Recipe;
      _processRecipeManager.ExportConvertConfigFromRecipe(recipe);
    }
 
    /// <summary>
    /// Enter pushes the text to the binding source, clears keyboard focus, focuses the nearest
    /// focusable ancestor and then renames. Escape restores the name from selection time.
    /// </summary>
    public void TextBoxNameEnterUpdate(ActionExecutionContext context)
    {
      var e = context.EventArgs as KeyEventArgs;
      if (context.Source is not TextBox textBox)
        return;
      
      if (e.Key == Key.Enter)
      {
        var dependencyProperty = TextBox.TextProperty;
        BindingExpression b = BindingOperations.GetBindingExpression(textBox, dependencyProperty);;
        if (b != null)
        {
          b.UpdateSource();
          Keyboard.ClearFocus();
        }

        // The walk starts at the logical parent and then climbs the visual tree, stopping at the
        // first focusable element.
        for (DependencyObject current = textBox.Parent; current != null; current = VisualTreeHelper.GetParent(current))
        {
          if (current is UIElement uiElement && uiElement.Focusable)
          {
            uiElement.Focus();
            break;
          }
        }
        Rename();
      }
      else if (e.Key == Key.Escape)
      {
        if( SelectedRecipeItem != null)
          SelectedRecipeItem.Name = _originalRecipeName;
      }
      else if (textBox.Text.Length < 1050)
      {
        // Any other key pushes the text to the source while it is shorter than 1050 characters.
        var dependencyProperty = TextBox.TextProperty;
        BindingExpression b = BindingOperations.GetBindingExpression(textBox, dependencyProperty);;
        if (b != null)
        {
          b.UpdateSource();
        }
      }
    }

    /// <summary>
    /// Leaving the name box also commits the rename, with the same checks as Enter.
    /// </summary>
    public void OnNameLostFocus(ActionExecutionContext context)
    {
      Rename();
    }
  }
}
