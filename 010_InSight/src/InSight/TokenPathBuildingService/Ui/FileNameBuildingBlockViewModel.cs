/*
 * Wraps one name segment as a clickable block. OnToggle raises Toggled with that segment, and
 * Index places the block in a five-column grid. Setting Index notifies GridRow and GridColumn too,
 * so Index 7 gives row 1 and column 2.
 */
using System.Windows;
using Caliburn.Micro;
using P1WindowsFoundation.FileNameBuilder.Segments;

namespace InSight.TokenPathBuildingService.Ui;

internal class FileNameBuildingBlockViewModel: Screen
{
	public ISegment Model { get; }
	public string ToolTip => Model.ToolTip;
	private int _index;

	public event Action<ISegment> Toggled;

	public FileNameBuildingBlockViewModel(ISegment model)
	{
		Model = model;
	}

	public void OnToggle()
	{
		Toggled?.Invoke(Model);
	}

	public int Index
	{
		get => _index;
		set
		{
			if (value == _index) return;
			_index = value;
			NotifyOfPropertyChange(() => Index);
			NotifyOfPropertyChange(() => GridRow);
			NotifyOfPropertyChange(() => GridColumn);
		}
	}

	public int GridRow => Index / 5;
	public int GridColumn => Index % 5;
}
