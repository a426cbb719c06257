/*
 * Drives a levels page with four tabs: combined RGB plus red, green and blue, each holding a
 * LevelsTabViewModel. A tab's OnChanged handler writes its black, white and midtone points into
 * the shared AdjustmentsEventGroup. The two InitializeLevels overloads push stored levels back
 * into the tabs, multiplying black and white by the histogram length. The RGB tab is marked
 * correct only while all three channel tabs hold identical points, and the same test picks the
 * default tab. Auto scans the histograms from both ends for the first bin above a count threshold
 * and passes those positions to GetAuto.
 */
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using Caliburn.Micro;
using InSight.EventGroups;
using InSight.UiSettings;
using P1.ImageSdk;

namespace InSight.UiAdjustmentTools;

/// <summary>View model for the levels adjustment page.</summary>
internal class LevelsViewModel : Settings2Item, IViewAware
{
	/// <summary>
	/// Stored by AttachView; OnPopup looks up its PopupMenu resource through this view.
	/// </summary>
	private object _view;
	public ObservableCollection<HistogramItem> LevelHistogramTabs { get; } = [];

	public LevelsTabViewModel RgbLevelsHistogram { get; private set; } = new();
	public LevelsTabViewModel RedLevelsHistogram { get; private set; } = new();
	public LevelsTabViewModel GreenLevelsHistogram { get; private set; } = new();
	public LevelsTabViewModel BlueLevelsHistogram { get; private set; } = new();

	private HistogramItem _rgbLevelHistogramTab = new(TabGroup.Rgb) {Header="RGB"};
	private HistogramItem _redLevelHistogramTab = new(TabGroup.Red) {Header="Red"};
	private HistogramItem _greenLevelHistogramTab = new(TabGroup.Green) {Header="Green"};
	private HistogramItem _blueLevelHistogramTab = new(TabGroup.Blue) {Header="Blue"};

	public HistogramItem SelectedLevelHistogram { get; set; }
	private AdjustmentsEventGroup _adjustmentsEventGroup;

	/// <summary>
	/// Per-bin counts set from outside; the length of RedHistogram also serves as the scale in
	/// InitializeLevels, with 512 used while it is null.
	/// </summary>
	public int[] RedHistogram { get; set; }
	public int[] GreenHistogram { get; set; }
	public int[] BlueHistogram { get; set; }
	/// <summary>
	/// When not null, these take precedence over the plain histograms for auto levels.
	/// </summary>
	public int[] AutoRedHistogram { get; set; }
	public int[] AutoGreenHistogram { get; set; }
	public int[] AutoBlueHistogram { get; set; }

	public LevelsViewModel(AdjustmentsEventGroup adjustmentsEventGroup)
	{
		_adjustmentsEventGroup = adjustmentsEventGroup;

		// Each tab's edits flow back to the event group through its handler; the fill flags color
		// the channel histograms.
		RgbLevelsHistogram.OnChanged += GetRgbLevel;
		RedLevelsHistogram.HistogramView.FillRed = true;
		RedLevelsHistogram.OnChanged += GetRedLevels;
		GreenLevelsHistogram.HistogramView.FillGreen = true;
		GreenLevelsHistogram.OnChanged += GetGreenLevels;
		BlueLevelsHistogram.HistogramView.FillBlue = true;
		BlueLevelsHistogram.OnChanged += GetBlueLevels;

		_rgbLevelHistogramTab.Content = RgbLevelsHistogram;
		_redLevelHistogramTab.Content = RedLevelsHistogram;
		_greenLevelHistogramTab.Content = GreenLevelsHistogram;
		_blueLevelHistogramTab.Content = BlueLevelsHistogram;

		LevelHistogramTabs.Add(_rgbLevelHistogramTab);
		LevelHistogramTabs.Add(_redLevelHistogramTab);
		LevelHistogramTabs.Add(_greenLevelHistogramTab);
		LevelHistogramTabs.Add(_blueLevelHistogramTab);

		// At this point the tabs still hold their starting points, so equal points select RGB and
		// anything else selects red.
		if (AreRGBSame())
		{
			SelectedLevelHistogram = _rgbLevelHistogramTab;
			return;
		}

		SelectedLevelHistogram = _redLevelHistogramTab;
	}

	public void AttachView(object view, object context = null)
	{
		_view = view;
		ViewAttached?.Invoke(this, null);
	}

	public object GetView(object context = null)
	{
		return _view;
	}

	public event EventHandler<ViewAttachedEventArgs> ViewAttached;

	/// <summary>
	/// Shows RGB when the channels match; otherwise RGB is swapped for red, while an already
	/// selected channel tab is kept. The notification is raised here because the property does not
	/// raise it on its own.
	/// </summary>
	public void SetDefaultTab()
	{
		if (AreRGBSame())
		{
			SelectedLevelHistogram = _rgbLevelHistogramTab;
		}
		else if (SelectedLevelHistogram == _rgbLevelHistogramTab)
		{
			SelectedLevelHistogram = _redLevelHistogramTab;
		}

		NotifyOfPropertyChange(() => SelectedLevelHistogram);
	}


	/// <summary>Used when switching images</summary>
	public void InitializeLevels(ConvertConfig data)
	{
		// With a 256-bin red histogram and a stored black level of 0.1, the red tab receives 25.6
		// as its black point; the midtone is passed unscaled.
		int scale = RedHistogram != null ? RedHistogram.Length : 512;
		RedLevelsHistogram.Initialize(data.BlackLevel.Red * scale, data.WhiteLevel.Red * scale, data.MidtoneLevel.Red, scale);
		GreenLevelsHistogram.Initialize(data.BlackLevel.Green * scale, data.WhiteLevel.Green * scale, data.MidtoneLevel.Green, scale);
		BlueLevelsHistogram.Initialize(data.BlackLevel.Blue * scale, data.WhiteLevel.Blue * scale, data.MidtoneLevel.Blue, scale);

		if (AreRGBSame())
		{
			RgbLevelsHistogram.Initialize(_adjustmentsEventGroup.BlackLevelRed.Data * scale, _adjustmentsEventGroup.WhiteLevelRed.Data * scale, _adjustmentsEventGroup.MidtoneLevelRed.Data, scale);
			RgbLevelsHistogram.IsCorrect = true;
		}
		else
		{
			RgbLevelsHistogram.IsCorrect = false;
		}
	}

	/// <summary>Used when changing some value (backlight for example)</summary>
	public void InitializeLevels()
	{
		int scale = RedHistogram != null ? RedHistogram.Length : 512;
		RedLevelsHistogram.Initialize(_adjustmentsEventGroup.BlackLevelRed.Data * scale, _adjustmentsEventGroup.WhiteLevelRed.Data * scale, _adjustmentsEventGroup.MidtoneLevelRed.Data, scale);
		GreenLevelsHistogram.Initialize(_adjustmentsEventGroup.BlackLevelGreen.Data * scale, _adjustmentsEventGroup.WhiteLevelGreen.Data * scale, _adjustmentsEventGroup.MidtoneLevelGreen.Data, scale);
		BlueLevelsHistogram.Initialize(_adjustmentsEventGroup.BlackLevelBlue.Data * scale, _adjustmentsEventGroup.WhiteLevelBlue.Data * scale, _adjustmentsEventGroup.MidtoneLevelBlue.Data, scale);

		if (AreRGBSame())
		{
			RgbLevelsHistogram.Initialize(_adjustmentsEventGroup.BlackLevelRed.Data * scale, _adjustmentsEventGroup.WhiteLevelRed.Data * scale, _adjustmentsEventGroup.MidtoneLevelRed.Data, scale);
			RgbLevelsHistogram.IsCorrect = true;
		}
		else
		{
			RgbLevelsHistogram.IsCorrect = false;
		}
	}

	/// <summary>
	/// Requires exact equality of the scaled black, white and midtone points across the three
	/// channel tabs; the first mismatch returns false.
	/// </summary>
	private bool AreRGBSame()
	{
		if (RedLevelsHistogram.ScaledBlackPoints != GreenLevelsHistogram.ScaledBlackPoints)
			return false;

		if (RedLevelsHistogram.ScaledBlackPoints != BlueLevelsHistogram.ScaledBlackPoints)
			return false;

		if (RedLevelsHistogram.ScaledWhitePoints != GreenLevelsHistogram.ScaledWhitePoints)
			return false;

		if (RedLevelsHistogram.ScaledWhitePoints != BlueLevelsHistogram.ScaledWhitePoints)
			return false;

		if (RedLevelsHistogram.ScaledMidtonePoints != GreenLevelsHistogram.ScaledMidtonePoints)
			return false;

		if (RedLevelsHistogram.ScaledMidtonePoints != BlueLevelsHistogram.ScaledMidtonePoints)
			return false;

		return true;
	}

	/// <summary>
	/// Each channel falls back to its plain histogram; returns false if any of the three is still
	/// null, and both auto paths then do nothing.
	/// </summary>
	private bool TryGetAutoHistograms(out int[] red, out int[] green, out int[] blue)
	{
		red = AutoRedHistogram ?? RedHistogram;
		green = AutoGreenHistogram ?? GreenHistogram;
		blue = AutoBlueHistogram ?? BlueHistogram;
		return red is not null && green is not null && blue is not null;
	}


	/// <summary>
	/// On the RGB tab one shared black and white point is found from the summed channels; on any
	/// other tab each channel gets its own.
	/// </summary>
	public void OnAuto()
	{
		if (SelectedLevelHistogram == _rgbLevelHistogramTab)
		{
			OnAutoEqual();
		}
		else
		{
			OnAutoIndividual();
		}
	}

	private void OnAutoEqual()
	{
		// Set before the checks, so the RGB tab is marked correct even when no histogram is
		// available.
		RgbLevelsHistogram.IsCorrect = true;

		if (!TryGetAutoHistograms(out var red, out var green, out var blue))
			return;

		// The shortest length keeps every index valid for all three arrays.
		int total = Math.Min(red.Length, Math.Min(green.Length, blue.Length));

		if (total <= 1)
			return;

		double xPt1 = 0;
		double xPt2 = 0;

		bool actionPt1 = false;
		bool actionPt2 = false;

		// For total 512, middle is 511: j rises from 0 while middle - j falls from 511. The first
		// left bin whose summed count reaches 15 becomes the black point, and the first right bin
		// reaching 21 becomes the white point. A point never found stays 0.
		int middle = total - 1;

		// i and j always move together; the loop stops at middle - 1, so the left scan never
		// reaches the last bin and the right scan never reaches bin 0.
		for (int i = 0, j = 0; i < middle; i++, j++)
		{
			var leftXs = red[j] + green[j] + blue[j];
			var rightXs = red[middle - j] + green[middle - j] + blue[middle - j];

			if (leftXs >= 15 && !actionPt1)
			{
				xPt1 = j;
				actionPt1 = true;
			}

			if (rightXs >= 21 && !actionPt2)
			{
				xPt2 = middle - j;
				actionPt2 = true;
			}

			// Stops as soon as both ends have been found.
			if (actionPt1 & actionPt2)
			{
				break;
			}
		}

		// The shortest length is passed as the scale for the combined tab.
		RgbLevelsHistogram.GetAuto(xPt1, xPt2, total);
	}

	/// <summary>
	/// Runs the same two-ended scan separately for each channel, with thresholds of 5 for the black
	/// point and 7 for the white point. Any point not found stays 0.
	/// </summary>
	private void OnAutoIndividual()
	{
		if (!TryGetAutoHistograms(out var red, out var green, out var blue))
			return;

		double blackPointX1 = 0;
		double blackPointX2 = 0;
		double blackPointX3 = 0;

		double whitePointX1 = 0;
		double whitePointX2 = 0;
		double whitePointX3 = 0;

		bool actionPt1 = false;
		bool actionPt2 = false;
		bool actionPt3 = false;
		bool actionPt2_1 = false;
		bool actionPt2_2 = false;
		bool actionPt2_3 = false;

		// Arrays of length 0 or 1 give a maxIndex of 0 or less and leave every channel unchanged.
		int maxIndex = Math.Min(red.Length, Math.Min(green.Length, blue.Length)) - 1;

		if (maxIndex <= 0)
			return;

		for (int i = 0; i < maxIndex; i++)
		{
			int redLeft = red[i];
			int redRight = red[maxIndex - i];

			int greenLeft = green[i];
			int greenRight = green[maxIndex - i];

			int blueLeft = blue[i];
			int blueRight = blue[maxIndex - i];

			if (redLeft >= 5 && !actionPt1)
			{
				blackPointX1 = i;
				actionPt1 = true;
			}

			if (redRight >= 7 && !actionPt2_1)
			{
				whitePointX1 = maxIndex - i;
				actionPt2_1 = true;
			}

			if (greenLeft >= 5 && !actionPt2)
			{
				blackPointX2 = i;
				actionPt2 = true;
			}

			if (greenRight >= 7 && !actionPt2_2)
			{
				whitePointX2 = maxIndex - i;
				actionPt2_2 = true;
			}

			if (blueLeft >= 5 && !actionPt3)
			{
				blackPointX3 = i;
				actionPt3 = true;
			}

			if (blueRight >= 7 && !actionPt2_3)
			{
				whitePointX3 = maxIndex - i;
				actionPt2_3 = true;
			}

			// The loop ends only once all six points are found; otherwise it runs the full range.
			if (actionPt1 & actionPt2_1 & actionPt2 & actionPt2_2 & actionPt3 & actionPt2_3)
			{
				break;
			}
		}

		// Each channel passes its own array length as its scale, not the shared minimum.
		RedLevelsHistogram.GetAuto(blackPointX1, whitePointX1, red.Length);
		GreenLevelsHistogram.GetAuto(blackPointX2, whitePointX2, green.Length);
		BlueLevelsHistogram.GetAuto(blackPointX3, whitePointX3, blue.Length);
	}

	/// <summary>
	/// Divides the scaled black and white points by 255 and writes the same values into all three
	/// channels, so a black point of 51 becomes 0.2 in each; the midtone is copied without scaling.
	/// InitializeLevels then reloads the channel tabs from the event group.
	/// </summary>
	public void GetRgbLevel()
	{
		var blackPointsPercents = RgbLevelsHistogram.ScaledBlackPoints * 1.0 / 255;
		var whitePointsPercents = RgbLevelsHistogram.ScaledWhitePoints * 1.0 / 255;
		var midtonePointsPercents = RgbLevelsHistogram.ScaledMidtonePoints;

		_adjustmentsEventGroup.BlackLevelRed.Data = (float)blackPointsPercents;
		_adjustmentsEventGroup.BlackLevelGreen.Data = (float)blackPointsPercents;
		_adjustmentsEventGroup.BlackLevelBlue.Data = (float)blackPointsPercents;

		_adjustmentsEventGroup.WhiteLevelRed.Data = (float)whitePointsPercents;
		_adjustmentsEventGroup.WhiteLevelGreen.Data = (float)whitePointsPercents;
		_adjustmentsEventGroup.WhiteLevelBlue.Data = (float)whitePointsPercents;

		_adjustmentsEventGroup.MidtoneLevelRed.Data = (float)midtonePointsPercents;
		_adjustmentsEventGroup.MidtoneLevelGreen.Data = (float)midtonePointsPercents;
		_adjustmentsEventGroup.MidtoneLevelBlue.Data = (float)midtonePointsPercents;

		InitializeLevels();
	}

	/// <summary>
	/// A single-channel edit writes only that channel's three values and re-evaluates whether the
	/// RGB tab still matches, without reloading the other tabs.
	/// </summary>
	public void GetRedLevels()
	{
		var blackPointsPercents = RedLevelsHistogram.ScaledBlackPoints * 1.0 / 255;
		var whitePointsPercents = RedLevelsHistogram.ScaledWhitePoints * 1.0 / 255;
		var midtonePointsPercents = RedLevelsHistogram.ScaledMidtonePoints;

		_adjustmentsEventGroup.MidtoneLevelRed.Data = (float)midtonePointsPercents;
		_adjustmentsEventGroup.WhiteLevelRed.Data = (float)whitePointsPercents;
		_adjustmentsEventGroup.BlackLevelRed.Data = (float)blackPointsPercents;

		RgbLevelsHistogram.IsCorrect = AreRGBSame();
	}

	public void GetGreenLevels()
	{
		var blackPointsPercents = GreenLevelsHistogram.ScaledBlackPoints * 1.0 / 255;
		var whitePointsPercents = GreenLevelsHistogram.ScaledWhitePoints * 1.0 / 255;
		var midtonePointsPercents = GreenLevelsHistogram.ScaledMidtonePoints;

		_adjustmentsEventGroup.MidtoneLevelGreen.Data = (float)midtonePointsPercents;
		_adjustmentsEventGroup.WhiteLevelGreen.Data = (float)whitePointsPercents;
		_adjustmentsEventGroup.BlackLevelGreen.Data = (float)blackPointsPercents;

		RgbLevelsHistogram.IsCorrect = AreRGBSame();
	}

	public void GetBlueLevels()
	{
		var blackPointsPercents = BlueLevelsHistogram.ScaledBlackPoints * 1.0 / 255;
		var whitePointsPercents = BlueLevelsHistogram.ScaledWhitePoints * 1.0 / 255;
		var midtonePointsPercents = BlueLevelsHistogram.ScaledMidtonePoints;

		_adjustmentsEventGroup.MidtoneLevelBlue.Data = (float)midtonePointsPercents;
		_adjustmentsEventGroup.WhiteLevelBlue.Data = (float)whitePointsPercents;
		_adjustmentsEventGroup.BlackLevelBlue.Data = (float)blackPointsPercents;

		RgbLevelsHistogram.IsCorrect = AreRGBSame();
	}

	/// <summary>
	/// Opens the PopupMenu at the mouse position, anchored to the sender; returns quietly if no
	/// view is attached or the resource is not a ContextMenu.
	/// </summary>
	public void OnPopup(object sender, RoutedEventArgs e)
	{
		if (GetView() is not FrameworkElement view)
			return;

		if (view.FindResource("PopupMenu") is not ContextMenu contextMenu)
			return;

		contextMenu.PlacementTarget = sender as UIElement;
		contextMenu.Placement = System.Windows.Controls.Primitives.PlacementMode.MousePoint;
		contextMenu.IsOpen = true;
	}

	/// <summary>
	/// Resets all four tabs, the combined tab included.
	/// </summary>
	public void OnRestore()
	{
		RgbLevelsHistogram.Reset();
		RedLevelsHistogram.Reset();
		GreenLevelsHistogram.Reset();
		BlueLevelsHistogram.Reset();
	}

	/// <summary>
	/// Notifying after each assignment means the view sees two selection changes that end on red,
	/// even when red was already selected.
	/// </summary>
	public void Clear()
	{
		SelectedLevelHistogram = _blueLevelHistogramTab;
		NotifyOfPropertyChange(() => SelectedLevelHistogram);
		SelectedLevelHistogram = _redLevelHistogramTab;
		NotifyOfPropertyChange(() => SelectedLevelHistogram);
	}
}
