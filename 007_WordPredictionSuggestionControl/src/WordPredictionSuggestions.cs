/*
 * Shows a borderless or tool-window popup listing suggested words, positions it under, after or at
 * a fixed point relative to coordinates supplied by the owner, and reports the chosen word back
 * through events. The owner fills the list with AddWordSuggestion, then calls
 * PositionSuggestionForm, which rebuilds the list box from the stored words, sizes the form to fit
 * and shows it. Keyboard, mouse and context-menu handlers change selection, settings and position,
 * and most of them pass text to the SpeakMe delegate so the list and the menu can be read aloud.
 * The flag _ignoreActivationEvents is shared between the show path, the menu handlers and the
 * Activated/Deactivate handlers, so that showing or repositioning the form programmatically does
 * not count as the user leaving it.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace WordPredictionSuggestionControl
{
	public class WordPredictionSuggestions : Form
	{
		// ReSharper disable once InconsistentNaming
		private static readonly string POSITION_HELP_TEXT = "Use arrow keys or mouse to set position.  Double click or press Enter to save.";

		/// <summary>
		/// Baseline configuration sum; -1 until the first PositionSuggestionForm call records it,
		/// and HasConfigurationChanges reports false while it is -1.
		/// </summary>
		private int _configurationCheckSum;
		/// <summary>
		/// Last context-menu text passed to SpeakMe, kept so repeated Paint events do not speak the
		/// same item again.
		/// </summary>
		private string _lastContextMenuTextRead = string.Empty;
		/// <summary>
		/// One-shot guard: while true, Activated is ignored and the next Deactivate only clears it
		/// and returns.
		/// </summary>
		private bool _ignoreActivationEvents;
		private bool _escapeClosesFocusedList;
		private bool _useCtrlDownArrow;
		private bool _configuredBorder;
		private bool _showWordSelectionHotKey;
		private double _configuredOpacity;
		/// <summary>
		/// When true, SelectedValueChanged does not speak the newly selected word.
		/// </summary>
		private bool _stopTalking;
		/// <summary>
		/// Set by selection, Escape and deactivation to break out of the read-visible-words loop.
		/// </summary>
		private bool _stopReadAllVisible;

		private Size _previousListSize = Size.Empty;

		/// <summary>
		/// Words in insertion order; list box items are rebuilt from this list, so item indexes
		/// match its indexes.
		/// </summary>
		private readonly List<string> _suggestedWords;
		/// <summary>
		/// Background colors for words added with a color; a word with an entry also enables the
		/// definition menu item.
		/// </summary>
		private readonly Dictionary<string, Color> _wordColors;

		private bool _inPositionSettingMode;
		private Point _offset;
		private ControlPositionSetting _positionSetting;
		/// <summary>
		/// Word currently being read by the read-visible-words loop; DrawList paints it with a
		/// highlight.
		/// </summary>
		private string _suggestionWordBeingSpoken = string.Empty;

		private IContainer components;
		private CustomListBox _suggestionsListBox;
		private ContextMenuStrip _contextMenuStrip;
		private ToolStripMenuItem _positionToolStripMenuItem;
		private ToolStripMenuItem _positionUnderCurrentWordToolStripMenuItem;
		private ToolStripMenuItem _positionAfterCurrentWordToolStripMenuItem;
		private ToolStripMenuItem _positionSetFixedToolStripMenuItem;
		private ToolStripMenuItem _trainToolStripMenuItem;
		private Label _moveToFixedPositionLabel;
		private ToolStripMenuItem _borderToolStripMenuItem;
		private ToolStripMenuItem _opacityToolStripMenuItem;
		private ToolStripMenuItem _increaseOpacityToolStripMenuItem;
		private ToolStripMenuItem _decreaseOpacityToolStripMenuItem;
		private ToolStripMenuItem _selectKeyToolStripMenuItem;
		private ToolStripMenuItem _setSelectKeyDownArrowToolStripMenuItem;
		private ToolStripMenuItem _setSelectKeyCtrlDownArrowToolStripMenuItem;
		private ToolStripMenuItem _escapeClosesListWindowToolStripMenuItem;
		private ToolStripMenuItem _showWordListDefinitionToolStripMenuItem;
		private ToolTip _toolTip;
		private ToolStripMenuItem _readVisibleWordsToolStripMenuItem;
		private ToolStripMenuItem _showWordSelectionHotKeyToolStripMenuItem;

		/// <summary>
		/// Set true before each word is sent to SpeakMe by the read-visible-words loop; the speaker
		/// clears it to let the loop move on sooner.
		/// </summary>
		public bool WaitOnNextSpeakWordRequest;

		public delegate void ActivationKeySelectedHandler(object sender, EventArgs e);
		public delegate void ReturnToOwner(object sender, EventArgs e);
		public delegate void ShowWordListDefinitionHandler(object sender, WordSelectedArgs e);
		public delegate void SpeakThisWord(string word);
		public delegate void TrainingSelectedHandler(object sender, EventArgs e);
		public delegate void WordSelectedHandler(object sender, WordSelectedArgs e);

		public event ActivationKeySelectedHandler OnActivationKeySelected;
		public event WordSelectedHandler OnWordSelected;
		public event ShowWordListDefinitionHandler OnShowWordListDefinition;
		public event TrainingSelectedHandler OnTrainingSelected;
		public event ReturnToOwner OnReturnToOwner;

		public SpeakThisWord SpeakMe;

		public bool UseCtrlDownArrow
		{
			get => _useCtrlDownArrow;
			set
			{
				_useCtrlDownArrow = value;
				// Updates the menu check marks and raises OnActivationKeySelected so the owner
				// learns of the new select key.
				UpdateSelectionKey();
			}
		}

		public bool ShowWordSelectionHotKey
		{
			get => _showWordSelectionHotKey;
			set
			{
				_showWordSelectionHotKey = value;
				SetShowWordSelectionHotKeyCheckState();
			}
		}

		public bool EscapeClosesFocusedList
		{
			get => _escapeClosesFocusedList;
			set
			{
				_escapeClosesFocusedList = value;
				SetEscapeClosesListWindowCheckState();
			}
		}

		public bool LeftArrowActsLikeEscape { get; set; }

		public ControlPositionSetting PositionSetting
		{
			get => _positionSetting;
			set
			{
				_positionSetting = value;
				HandlePositionSettingChange();
			}
		}

		public int MaxVisibleWords { get; set; }
		public int UnderOrAfterWordPositionOffset { get; set; }

		public bool ConfiguredBorder
		{
			get => _configuredBorder;
			set
			{
				_configuredBorder = value;
				UpdateShowBorder();
			}
		}

		public double ConfiguredOpacity
		{
			get => _configuredOpacity;
			set
			{
				_configuredOpacity = value;
				UpdateOpacity();
			}
		}

		public Point FixedPositionLocation { get; set; }

		public bool IsActive => Visible && _suggestionsListBox.Focused;

		/// <summary>
		/// True only after a baseline sum has been taken and the current settings sum to a
		/// different value.
		/// </summary>
		public bool HasConfigurationChanges =>
		    _configurationCheckSum != -1 && _configurationCheckSum != CalculateConfigurationCheckSum();

		public WordPredictionSuggestions()
		{
			_configurationCheckSum = -1;
			DoubleBuffered = true;

			// The designer code must run first because every following line touches controls it
			// creates.
			InitializeComponent();

			Size = _suggestionsListBox.Size;
			// Going through the property rather than the field also sets the matching position
			// menu check marks.
			PositionSetting = ControlPositionSetting.UnderWord;

			_suggestedWords = new List<string>();

			_suggestionsListBox.DrawMode = DrawMode.OwnerDrawFixed;
			_suggestionsListBox.ItemHeight = 16;
			_suggestionsListBox.DrawItem += DrawList;

			_suggestionsListBox.MouseDown += _suggestionsListBox_MouseDown;
			_suggestionsListBox.Scroll += _suggestionsListBox_Scroll;

			_wordColors = new Dictionary<string, Color>();

			// The drag label spans the whole form width so it can be grabbed anywhere along the
			// top.
			_moveToFixedPositionLabel.Width = Width;

			_moveToFixedPositionLabel.Visible = false;

			if (PositionSetting == ControlPositionSetting.FixedPosition)
			{
				Location = FixedPositionLocation;
			}

			MaxVisibleWords = 15;
			UnderOrAfterWordPositionOffset = 30;

			_positionUnderCurrentWordToolStripMenuItem.Checked = true;
			ConfiguredBorder = true;
			ConfiguredOpacity = 1;
			UpdateShowBorder();
			UpdateOpacity();
			SetEscapeClosesListWindowCheckState();
			SetShowWordSelectionHotKeyCheckState();
			SetContextMenuEventHandlers();

			// Starts hidden; the form first appears through PositionSuggestionForm.
			Visible = false;
		}

		public void SetFont(string fontName, float fontSize)
		{
			// Names that are null or empty and sizes under 5 points are ignored, leaving the
			// current font in place.
			if (string.IsNullOrEmpty(fontName) || fontSize < 5)
				return;

			// Skips rebuilding when the requested font already matches, avoiding a resize and
			// repaint.
			if (_suggestionsListBox.Font.Name.Equals(fontName) && _suggestionsListBox.Font.Size == fontSize)
				return;

			var configuredFont = new Font(fontName, fontSize, FontStyle.Regular, GraphicsUnit.Point, 0);
			_suggestionsListBox.Font = configuredFont;
			// Each row gets 4 pixels of padding above the font height, e.g. a 15-pixel font gives
			// 19-pixel rows, which SizeSuggestionForm then uses for the form height.
			_suggestionsListBox.ItemHeight = _suggestionsListBox.Font.Height + 4;

			SizeSuggestionForm();
			_suggestionsListBox.Refresh();
		}

		public void PositionSuggestionForm(int x, int y, bool visible)
		{
			// The first call fixes the baseline against which HasConfigurationChanges compares
			// later settings.
			if (_configurationCheckSum == -1)
				_configurationCheckSum = CalculateConfigurationCheckSum();

			// Guards the Activated and Deactivate handlers while the form is shown and moved from
			// code; reset at the end of this method.
			_ignoreActivationEvents = true;
			RefreshSuggestionControl();
			// With no words the form is hidden and no position, opacity or owner notification is
			// applied.
			if (_suggestionsListBox.Items.Count == 0)
				Hide();
			else
			{
				SizeSuggestionForm();

				if (PositionSetting == ControlPositionSetting.FixedPosition)
				{
					Location = FixedPositionLocation;
				}
				else
				{
					// The offset is added on one axis only: with the default 30, UnderWord turns
					// (100, 200) into (100, 230) and AfterWord turns it into (130, 200).
					if (PositionSetting == ControlPositionSetting.UnderWord)
						y += UnderOrAfterWordPositionOffset;

					if (PositionSetting == ControlPositionSetting.AfterWord)
						x += UnderOrAfterWordPositionOffset;

					Location = new Point(x, y);
				}
				
				Opacity = ConfiguredOpacity;

				UpdateShowBorder();

				Visible = visible;
				
				if (visible)
				{
					Show();
					BringToFront();
				}

				Refresh();
				// TopMost is set after the refresh so the popup stays above the owner window.
				TopMost = true;

				// Tells the owner it can take focus back, since showing the popup should not keep
				// keyboard input.
				OnReturnToOwner?.Invoke(this, EventArgs.Empty);
			}

			_ignoreActivationEvents = false;
		}

		/// <summary>
		/// Adds a word unless it is already present; count is incremented only for words actually
		/// added, so the caller can track how many were accepted.
		/// </summary>
		public void AddWordSuggestion(string word, Color? color, ref int count)
		{
			if (_suggestedWords.Contains(word))
				return;

			_suggestedWords.Add(word);

			if (color != null)
				_wordColors.Add(word, color.Value);

			count++;
		}

		/// <summary>
		/// Empties the stored words, their colors and the visible list together so the indexes
		/// DrawList relies on stay aligned.
		/// </summary>
		public void Clear()
		{
			_suggestedWords.Clear();
			_wordColors.Clear();
			_suggestionsListBox.Items.Clear();

			Refresh();
		}

		public void RefreshSuggestionControl()
		{
			// BeginUpdate and EndUpdate suppress repainting while the items are replaced in one
			// batch.
			_suggestionsListBox.BeginUpdate();
			_suggestionsListBox.Items.Clear();
			if (_suggestedWords.Count > 0)
				_suggestionsListBox.Items.AddRange(_suggestedWords.ToArray());
			_suggestionsListBox.EndUpdate();
			_suggestionsListBox.Refresh();
		}

		#region Base Form Routines

		private void UpdateShowBorder()
		{
			FormBorderStyle = ConfiguredBorder ? FormBorderStyle.SizableToolWindow : FormBorderStyle.None;
			_borderToolStripMenuItem.Checked = ConfiguredBorder;
		}

		private void UpdateOpacity()
		{
			Opacity = ConfiguredOpacity;
			// Opacity moves in steps of 0.25; decrease is disabled at 0.25 or below and increase
			// at 1.
			_decreaseOpacityToolStripMenuItem.Enabled = ConfiguredOpacity > 0.25;
			_increaseOpacityToolStripMenuItem.Enabled = ConfiguredOpacity < 1;
		}

		private void UpdateSelectionKey()
		{
			_setSelectKeyDownArrowToolStripMenuItem.Checked = !UseCtrlDownArrow;
			_setSelectKeyCtrlDownArrowToolStripMenuItem.Checked = UseCtrlDownArrow;
			OnActivationKeySelected?.Invoke(this, EventArgs.Empty);
		}

		private void HandlePositionSettingChange()
		{
			switch (_positionSetting)
			{
				case ControlPositionSetting.UnderWord:
					_positionUnderCurrentWordToolStripMenuItem.Checked = true;
					_positionAfterCurrentWordToolStripMenuItem.Checked = false;
					_positionSetFixedToolStripMenuItem.Checked = false;
					break;
				case ControlPositionSetting.AfterWord:
					_positionUnderCurrentWordToolStripMenuItem.Checked = false;
					_positionAfterCurrentWordToolStripMenuItem.Checked = true;
					_positionSetFixedToolStripMenuItem.Checked = false;
					break;
				case ControlPositionSetting.FixedPosition:
					_positionUnderCurrentWordToolStripMenuItem.Checked = false;
					_positionAfterCurrentWordToolStripMenuItem.Checked = false;
					_positionSetFixedToolStripMenuItem.Checked = true;
					break;
			}
		}

		/// <summary>
		/// Fits the list box and form to the current items: height from the capped row count, width
		/// from the longest word.
		/// </summary>
		private void SizeSuggestionForm()
		{
			// Remembers the current list size so an unchanged result can return without resizing.
			_previousListSize = _suggestionsListBox.Size;
			
			var itemCount = _suggestionsListBox.Items.Count;

			if (itemCount > MaxVisibleWords)
				itemCount = MaxVisibleWords;

			// Rows are capped at MaxVisibleWords, plus half a row of slack; 20 words with 16-pixel
			// rows and the default cap of 15 give 15 * 16 + 8 = 248 pixels.
			var height = (_suggestionsListBox.ItemHeight * itemCount) + (_suggestionsListBox.ItemHeight / 2);

			// On equal lengths the later word wins; an empty list yields an empty string, a
			// measured width of 0 and so the 150-pixel minimum.
			var longestWord = _suggestedWords.Aggregate("", (max, cur) => max.Length > cur.Length ? max : cur);
			// A 1x1 bitmap only supplies a Graphics object for MeasureString; both are disposed
			// right after measuring.
			var bitmap = new Bitmap(1, 1);
			var g = Graphics.FromImage(bitmap);

			var width = (int)g.MeasureString(longestWord, _suggestionsListBox.Font).Width;
			g.Dispose();
			bitmap.Dispose();
			// Adds 30 percent margin and enforces a 150-pixel floor, e.g. a measured 100 becomes
			// 130, then 150.
			width += (int)(width * 0.3);

			if (width < 150)
				width = 150;

			if (new Size(width, height).Equals(_previousListSize))
				return;

			_suggestionsListBox.Height = height;
			_suggestionsListBox.Width = width;
			// The form is 8 pixels taller than the list box.
			Size = new Size(_suggestionsListBox.Width, _suggestionsListBox.Size.Height + 8);
		}

		/// <summary>
		/// Owner-draw handler for each row: picks the background from selection, the word's color
		/// and the word being read, then draws the text with an optional hot-key digit.
		/// </summary>
		private void DrawList(object sender, DrawItemEventArgs args)
		{
			if (args.Index < 0)
				return;

			// TopIndex is needed because hot-key digits count from the first visible row, not from
			// the start of the list.
			var top = _suggestionsListBox.TopIndex;
			var rect = args.Bounds;
			var brush = new SolidBrush(_suggestionsListBox.BackColor);
			// Selection takes precedence over the word's own color, and the word being read
			// overrides both.
			if ((args.State & DrawItemState.Selected) == DrawItemState.Selected)
				brush.Color = Color.LightCyan;
			else if (_wordColors.ContainsKey(_suggestedWords[args.Index]))
				brush.Color = _wordColors[_suggestedWords[args.Index]];

			if (!string.IsNullOrEmpty(_suggestionWordBeingSpoken) && _suggestedWords[args.Index].Equals(_suggestionWordBeingSpoken))
				brush.Color = Color.LightSeaGreen;

			args.Graphics.FillRectangle(brush, rect);
			brush.Dispose();
			
			// Text is grayed while the form is being repositioned.
			var fontBrush = _inPositionSettingMode ? Brushes.LightGray : Brushes.Black;
			var word = _suggestionsListBox.Items[args.Index].ToString();

			// Add on ordinal of shortcut key if configured to do so
			if (ShowWordSelectionHotKey)
			{
				// Visible rows are numbered 1 to 9, the tenth shows 0 and later rows two spaces;
				// with TopIndex 3, index 12 is row 10 and draws as "0".
				var item = args.Index - top + 1;
				var itemPlaceHolder = item < 10 ? item.ToString() : item == 10 ? "0" : "  ";
				word = $"{itemPlaceHolder}  {_suggestionsListBox.Items[args.Index]}";
			}

			args.Graphics.DrawString(word, args.Font, fontBrush, rect);
		}

		#endregion

		#region Support Routines

		/// <summary>
		/// Appends the toggle state, e.g. "Border" with true gives "Border -  enabled."; empty or
		/// null text throws ArgumentException.
		/// </summary>
		private string AddEnabledStatusDescriptive(string baseText, bool enabled)
		{
			if (string.IsNullOrEmpty(baseText))
				throw new ArgumentException(@"The provided base text cannot be empty.");
			return $"{baseText} - {(enabled ? " enabled." : " disabled.")}";
		}

		/// <summary>
		///  Speaks the passed in context menu item, including the stated of the boolean toggle with and enabled/disable clause.
		/// </summary>
		/// <param name="baseText">The base text representing the menu item name.</param>
		/// <param name="enabled">The enabled/disabled state to add to the spoken text.</param>
		private void SpeakBooleanContextListItem(string baseText, bool enabled)
		{
			SpeakMe?.Invoke(AddEnabledStatusDescriptive(baseText, enabled));
		}

		/// <summary>
		///  Determines if the spoken text for a context menu items needs the enabled status considered when speaking the text.
		/// </summary>
		/// <param name="tsi">The <see cref="ToolStripItem"/> which will be spoken.</param>
		/// <returns><see langword="true"/> if the enabled status needs to be spoken with the text; otherwise <see langword="false"/>.</returns>
		private bool RequiresEnabledStatusAddedToDescriptive(ToolStripItem tsi)
		{
			if (tsi == null)
				return false;

			// Only toggle-style items are listed; parent menus and action items such as Train are
			// spoken by name alone.
			return tsi == _escapeClosesListWindowToolStripMenuItem 
			    || tsi == _positionAfterCurrentWordToolStripMenuItem
			    || tsi == _positionUnderCurrentWordToolStripMenuItem
			    || tsi == _positionSetFixedToolStripMenuItem
			    || tsi == _setSelectKeyCtrlDownArrowToolStripMenuItem
			    || tsi == _setSelectKeyDownArrowToolStripMenuItem
			    || tsi == _borderToolStripMenuItem
			    || tsi == _showWordSelectionHotKeyToolStripMenuItem;
		}

		/// <summary>
		/// Raises OnWordSelected with the selected item's text, then clears and hides the popup;
		/// without a subscriber or a selection nothing happens beyond stopping a read-out.
		/// </summary>
		private void HandleSuggestedWordSelection()
		{
			// When starting to read the word list, the keyboard can also be used to change selection...may cause issues....
			_stopReadAllVisible = true;

			if (OnWordSelected == null) 
				return;

			if (_suggestionsListBox.SelectedIndex < 0) 
				return;

			var selectedWord = new WordSelectedArgs(_suggestionsListBox.SelectedItem.ToString());
			OnWordSelected(this, selectedWord);
			Clear();
			Hide();
		}

		/// <summary>
		/// Raises OnShowWordListDefinition for the selected word and returns that word, or an empty
		/// string when there is no subscriber or no selection.
		/// </summary>
		private string HandleShowWordListDefinitionRequest()
		{
			if (OnShowWordListDefinition == null)
				return string.Empty;

			if (_suggestionsListBox.SelectedIndex < 0)
				return string.Empty;

			var selectedWord = new WordSelectedArgs(_suggestionsListBox.SelectedItem.ToString());
			OnShowWordListDefinition(this, selectedWord);

			return selectedWord.SelectedWord;
		}

		private void HandleContextMenuRequest(Point pos)
		{
			// The menu is not offered while the form is being repositioned or when it is already
			// open.
			if (_inPositionSettingMode) 
				return;

			if (_contextMenuStrip.Visible) 
				return;

			_contextMenuStrip.Show(this, pos);
		}

		/// <summary>
		/// Moves the form 10 pixels per arrow key; any other key leaves it where it is.
		/// </summary>
		private void HandleMoveViaArrowKeys(Keys keyCode)
		{
			Point modifiedPosition;

			switch (keyCode)
			{
				case Keys.Up:
					modifiedPosition = new Point(Location.X, Location.Y - 10);
					break;
				case Keys.Down:
					modifiedPosition = new Point(Location.X, Location.Y + 10);
					break;
				case Keys.Left:
					modifiedPosition = new Point(Location.X - 10, Location.Y);
					break;
				case Keys.Right:
					modifiedPosition = new Point(Location.X + 10, Location.Y);
					break;
				default:
					return;
			}

			Location = modifiedPosition;
		}

		/// <summary>
		/// Ends positioning mode and stores the current location as the fixed position.
		/// </summary>
		private void SetSuggestionListLocation()
		{
			// Set so that the following Deactivate is skipped once and does not clear the
			// selection.
			_ignoreActivationEvents = true;
			_inPositionSettingMode = false;
			FixedPositionLocation = Location;
			_moveToFixedPositionLabel.Visible = false;
			Size = _suggestionsListBox.Size;
			Refresh();
		}

		private void SetEscapeClosesListWindowCheckState()
		{
			_escapeClosesListWindowToolStripMenuItem.Checked = EscapeClosesFocusedList;
		}

		private void SetShowWordSelectionHotKeyCheckState()
		{
			_showWordSelectionHotKeyToolStripMenuItem.Checked = ShowWordSelectionHotKey;
		}

		/// <summary>
		/// Calculates a generic sum of property values that are "user configurable".
		/// </summary>
		/// <returns>The configuration check sum value.</returns>
		/// <remarks>
		/// This may not actually represent a check sum, per-se, and is only intended
		/// as a means to determine IF changes that have been made since this control
		/// has been created to warrant re-applying the user saved settings (the configuration).
		/// </remarks>
		private int CalculateConfigurationCheckSum()
		{
			// Boolean settings add a short tag only when true, other values their text form; the
			// pieces are joined into one string.
			var config = string.Join(string.Empty, new object[]
			    {
					UseCtrlDownArrow ? "UCT" : string.Empty,
					EscapeClosesFocusedList ? "ECT" : string.Empty,
					PositionSetting,
					MaxVisibleWords,
					UnderOrAfterWordPositionOffset,
					ConfiguredBorder ? "CBT" : string.Empty,
					ShowWordSelectionHotKey ? "SWS" : string.Empty,
					ConfiguredOpacity,
					FixedPositionLocation.X,
					FixedPositionLocation.Y,
				});
			
			// The result is the sum of the string's character codes, so it changes with most
			// setting changes without storing each value.
			return config.Sum(x => x);
		}

		#endregion

		#region Event Handlers

		/// <summary>
		/// When the user moves focus into the popup, it becomes fully opaque and the first visible
		/// row is selected, which also makes SelectedValueChanged speak that word.
		/// </summary>
		private void WordPredictionsSuggestions_Activated(object sender, EventArgs e)
		{
			if (_ignoreActivationEvents)
				return;

			Opacity = 1;
			Visible = true;

			if (_suggestionsListBox.Items.Count > 0)
				_suggestionsListBox.SelectedIndex = _suggestionsListBox.TopIndex;
		}

		private void WordPredictionsSuggestions_Deactivate(object sender, EventArgs e)
		{
			// Consumes the one-shot guard set by code that shows or moves the form, so a
			// programmatic focus change does not reset the list.
			if (_ignoreActivationEvents)
			{
				_ignoreActivationEvents = false;
				return;
			}

			// When starting to read the word list, the keyboard can also be used to change selection...may cause issues....
			_stopReadAllVisible = true;
			// Returns to the configured opacity and drops the selection once focus really leaves.
			Opacity = ConfiguredOpacity;
			_suggestionsListBox.ClearSelected();
			Refresh();
		}

		private void _suggestionsListBox_KeyDown(object sender, KeyEventArgs e)
		{
			// Escape, or Left when configured to act like Escape, is checked first so it works
			// even in positioning mode; it always returns focus to the owner and hides the list
			// only when EscapeClosesFocusedList is set.
			if (e.KeyCode == Keys.Escape || (LeftArrowActsLikeEscape && e.KeyCode == Keys.Left))
			{
				e.Handled = true;
				_stopReadAllVisible = true;
				OnReturnToOwner?.Invoke(this, EventArgs.Empty);
				if (EscapeClosesFocusedList) 
					Hide();
			}
			else if (_inPositionSettingMode)
			{
				// In positioning mode Enter saves the location and all keys are marked handled, so
				// the list selection does not change.
				if (e.KeyCode == Keys.Return) 
					SetSuggestionListLocation();
				// Left, Up, Right and Down are contiguous in the Keys enumeration, so this range
				// covers the four arrows.
				if (e.KeyCode >= Keys.Left && e.KeyCode <= Keys.Down) 
					HandleMoveViaArrowKeys(e.KeyCode);
				e.Handled = true;
			}
			else if (e.KeyCode == Keys.Return)
			{
				HandleSuggestedWordSelection();
				e.Handled = true;
			}
			else if (e.KeyCode == Keys.Apps || e.KeyData == (Keys.F10 | Keys.Shift))
			{
				// The Applications key or Shift+F10 opens the menu just to the right of the form.
				HandleContextMenuRequest(new Point(Width + 5, 0));
				e.Handled = true;
			}
			else if (ShowWordSelectionHotKey)
			{
				var num = NumericKeyValue(e);

				if (num != -1)
				{
					e.Handled = true;

					// Key 0 stands for the tenth visible row, matching the "0" label drawn by
					// DrawList.
					if (num == 0)
						num = 10;

					// Digits beyond the item count or the visible cap are handled but do nothing.
					if (num > _suggestionsListBox.Items.Count || num > MaxVisibleWords)
						return;

					// Picks relative to the first visible row: with TopIndex 4, key 3 selects
					// index 6.
					_suggestionsListBox.SelectedIndex = _suggestionsListBox.TopIndex + (num - 1);
					HandleSuggestedWordSelection();
				}

				// Scrolling with these keys changes TopIndex, so the list is redrawn to renumber
				// the hot-key labels.
				if (e.KeyCode == Keys.Up || e.KeyCode == Keys.Down || e.KeyCode == Keys.PageUp || e.KeyCode == Keys.PageDown)
					_suggestionsListBox.Invalidate(true);
			}
		}

		/// <summary>
		/// Returns the value of the key entered, or negative 1 if not a numeric key.  Digit keys on both the main keyboard
		/// and the number pad are mapped to the values zero through nine.
		/// </summary>
		/// <param name="keyDownArgs">The details of the key pressed.</param>
		private int NumericKeyValue(KeyEventArgs keyDownArgs)
		{
			var numericKey = -1;

			// D0 to D9 and NumPad0 to NumPad9 are each contiguous, so subtracting the first key
			// gives 0 to 9; KeyValue 0x35 for D5 minus 0x30 gives 5.
			if (keyDownArgs.KeyCode >= Keys.D0 && keyDownArgs.KeyCode <= Keys.D9)
				numericKey = keyDownArgs.KeyValue - (int)Keys.D0;
			else if (keyDownArgs.KeyCode >= Keys.NumPad0 && keyDownArgs.KeyCode <= Keys.NumPad9)
				numericKey = keyDownArgs.KeyValue - (int)Keys.NumPad0;

			return numericKey;
		}

		private void _suggestionsListBox_MouseDoubleClick(object sender, MouseEventArgs e)
		{
			HandleSuggestedWordSelection();
		}

		private void _suggestionsListBox_MouseDown(object sender, MouseEventArgs e)
		{
			ScrollControlIntoView(_suggestionsListBox);
			// A right click opens the menu at the click point within the form.
			if (e.Button == MouseButtons.Right) 
				HandleContextMenuRequest(new Point(e.X, e.Y));
		}

		private void _suggestionsListBox_Scroll(object sender, ScrollEventArgs e)
		{
			// Refresh list so words are spoken correctly if context menu read all visible words is invoked
			_suggestionsListBox.Invalidate(true);
		}

		private void _positionUnderCurrentWordToolStripMenuItem_Click(object sender, EventArgs e)
		{
			// Set before the change so that the focus change caused by the menu skips one
			// Deactivate.
			_ignoreActivationEvents = true;
			PositionSetting = ControlPositionSetting.UnderWord;
			SpeakBooleanContextListItem(_positionUnderCurrentWordToolStripMenuItem.Text, true);
		}

		private void _positionAfterCurrentWordToolStripMenuItem_Click(object sender, EventArgs e)
		{
			_ignoreActivationEvents = true;
			PositionSetting = ControlPositionSetting.AfterWord;
			SpeakBooleanContextListItem(_positionAfterCurrentWordToolStripMenuItem.Text, true);
		}

		private void _positionSetFixedToolStripMenuItem_Click(object sender, EventArgs e)
		{
			_ignoreActivationEvents = true;
			PositionSetting = ControlPositionSetting.FixedPosition;
			// Enters positioning mode: the drag label is shown, key input moves the form, and
			// Enter or a double-click on the label saves the location.
			_inPositionSettingMode = true;
			_moveToFixedPositionLabel.Width = Width;
			_moveToFixedPositionLabel.Visible = true;

			SpeakBooleanContextListItem(_positionSetFixedToolStripMenuItem.Text, true);
		}

		private void _moveToFixedPositionLabel_DoubleClick(object sender, EventArgs e)
		{
			SetSuggestionListLocation();
		}

		private void _moveToFixedPositionLabel_MouseDown(object sender, MouseEventArgs e)
		{
			// Remembers where inside the label the drag started.
			_offset = new Point(e.X, e.Y);
		}

		private void _moveToFixedPositionLabel_MouseMove(object sender, MouseEventArgs e)
		{
			if (e.Button != MouseButtons.Left) 
				return;

			// Moves the form by the mouse's travel from the grab point; grabbed at (20, 5) and
			// moved to (30, 8), the form shifts 10 right and 3 down.
			Location = new Point(Location.X + e.X - _offset.X, Location.Y + e.Y - _offset.Y);
		}

		private void _trainToolStripMenuItem_Click(object sender, EventArgs e)
		{
			OnTrainingSelected?.Invoke(this, EventArgs.Empty);
		}

		private void _borderToolStripMenuItem_Click(object sender, EventArgs e)
		{
			ConfiguredBorder = !ConfiguredBorder;
			UpdateShowBorder();
			SpeakBooleanContextListItem(_borderToolStripMenuItem.Text, ConfiguredBorder);
		}

		private void _increaseOpacityToolStripMenuItem_Click(object sender, EventArgs e)
		{
			// Steps of 0.25 from the current value; UpdateOpacity then enables or disables the two
			// items for the new value.
			if (ConfiguredOpacity < 1)
				ConfiguredOpacity += 0.25;
			UpdateOpacity();
		}

		private void _decreaseOpacityToolStripMenuItem_Click(object sender, EventArgs e)
		{
			if (ConfiguredOpacity > 0)
				ConfiguredOpacity -= 0.25;
			UpdateOpacity();
		}

		private void _setSelectKeyDownArrowToolStripMenuItem_Click(object sender, EventArgs e)
		{
			UseCtrlDownArrow = false;
			UpdateSelectionKey();
			SpeakBooleanContextListItem(_setSelectKeyDownArrowToolStripMenuItem.Text, true);
		}

		private void _setSelectKeyCtrlDownArrowToolStripMenuItem_Click(object sender, EventArgs e)
		{
			UseCtrlDownArrow = true;
			UpdateSelectionKey();
			SpeakBooleanContextListItem(_setSelectKeyCtrlDownArrowToolStripMenuItem.Text, true);
		}

		private void _escapeClosesListWindowToolStripMenuItem_Click(object sender, EventArgs e)
		{
			EscapeClosesFocusedList = !EscapeClosesFocusedList;
			SpeakBooleanContextListItem(_escapeClosesListWindowToolStripMenuItem.Text, EscapeClosesFocusedList);
		}

		private void _showWordSelectionHotKeyToolStripMenuItem_Click(object sender, EventArgs e)
		{
			ShowWordSelectionHotKey = !ShowWordSelectionHotKey;
			SpeakBooleanContextListItem(_showWordSelectionHotKeyToolStripMenuItem.Text, ShowWordSelectionHotKey);
			// Repaints so the hot-key digits appear or disappear at once.
			_suggestionsListBox.Refresh();
		}

		private void _suggestionsListBox_SelectedValueChanged(object sender, EventArgs e)
		{
			// Suppressed while the definition handler resets the selection, so that change is not
			// read aloud.
			if (_stopTalking)
				return;

			if (_suggestionsListBox.SelectedItem != null)
			{
				var word = _suggestionsListBox.SelectedItem.ToString();
				if (string.IsNullOrEmpty(word)) 
					return;
				SpeakMe?.Invoke(word);
				_stopTalking = false;
				// The definition item is enabled only for words that were added with a color.
				_showWordListDefinitionToolStripMenuItem.Enabled = _wordColors.ContainsKey(word);
			}
		}

		/// <summary>
		/// Each menu item's Paint event is used to speak it when it becomes highlighted, whether by
		/// mouse or keyboard.
		/// </summary>
		private void SetContextMenuEventHandlers()
		{
			_trainToolStripMenuItem.Paint += ContextMenuStripMenuItem_Paint;
			_positionToolStripMenuItem.Paint += ContextMenuStripMenuItem_Paint;
			_borderToolStripMenuItem.Paint += ContextMenuStripMenuItem_Paint;
			_opacityToolStripMenuItem.Paint += ContextMenuStripMenuItem_Paint;
			_selectKeyToolStripMenuItem.Paint += ContextMenuStripMenuItem_Paint;
			_escapeClosesListWindowToolStripMenuItem.Paint += ContextMenuStripMenuItem_Paint;
			_showWordListDefinitionToolStripMenuItem.Paint += ContextMenuStripMenuItem_Paint;
			_positionAfterCurrentWordToolStripMenuItem.Paint += ContextMenuStripMenuItem_Paint;
			_positionUnderCurrentWordToolStripMenuItem.Paint += ContextMenuStripMenuItem_Paint;
			_positionSetFixedToolStripMenuItem.Paint += ContextMenuStripMenuItem_Paint;
			_increaseOpacityToolStripMenuItem.Paint += ContextMenuStripMenuItem_Paint;
			_decreaseOpacityToolStripMenuItem.Paint += ContextMenuStripMenuItem_Paint;
			_setSelectKeyDownArrowToolStripMenuItem.Paint += ContextMenuStripMenuItem_Paint;
			_setSelectKeyCtrlDownArrowToolStripMenuItem.Paint += ContextMenuStripMenuItem_Paint;
			_readVisibleWordsToolStripMenuItem.Paint += ContextMenuStripMenuItem_Paint;
			_showWordSelectionHotKeyToolStripMenuItem.Paint += ContextMenuStripMenuItem_Paint;
		}

		/// <summary>
		/// Speaks the text of the selected context menu item when it is painted, including its enabled status where applicable.
		/// </summary>
		private void ContextMenuStripMenuItem_Paint(object sender, PaintEventArgs e)
		{
			var menuItem = sender as ToolStripMenuItem;
			if (menuItem == null)
				return;

			// Paint fires for every item, so only the highlighted one is spoken.
			if (!menuItem.Selected)
				return;

			// A parent whose submenu is open is skipped, leaving speech to the highlighted child.
			if (menuItem.HasDropDownItems && menuItem.DropDown.Visible)
				return;

			var textToSpeak = menuItem.Text;

			if (RequiresEnabledStatusAddedToDescriptive(menuItem))
				textToSpeak = AddEnabledStatusDescriptive(textToSpeak, menuItem.Checked);

			// Paint repeats while an item stays highlighted; matching the last spoken text stops
			// it from being spoken again.
			if (textToSpeak.Equals(_lastContextMenuTextRead))
				return;

			_lastContextMenuTextRead = textToSpeak;
			SpeakMe?.Invoke(_lastContextMenuTextRead);
		}

		private void _showWordListDefinitionToolStripMenuItem_Click(object sender, EventArgs e)
		{
			// Silences selection speech while the selection is restored after the owner's
			// definition handler runs.
			_stopTalking = true;
			var selectedItem = HandleShowWordListDefinitionRequest();

			if (_suggestionsListBox.Items.Count > 0)
				_suggestionsListBox.SelectedIndex = string.IsNullOrEmpty(selectedItem) || !_suggestionsListBox.Items.Contains(selectedItem) ? 0 : _suggestionsListBox.Items.IndexOf(selectedItem);

			_stopTalking = false;
		}

		private void _moveToFixedPositionLabel_MouseHover(object sender, EventArgs e)
		{
			if (_moveToFixedPositionLabel.Visible)
				SpeakMe?.Invoke(POSITION_HELP_TEXT);
		}

		/// <summary>
		/// Reads each visible row aloud in turn, highlighting it while spoken, until the rows run
		/// out or _stopReadAllVisible is set by selection, Escape or deactivation.
		/// </summary>
		private async void _readVisibleWordsToolStripMenuItem_Click(object sender, EventArgs e)
		{
			_stopReadAllVisible = false;
			_suggestionWordBeingSpoken = string.Empty;
			var top = _suggestionsListBox.TopIndex;

			// The number of times or list should iterate...this is the configured number of item that will be shown
			var itemHeight = _suggestionsListBox.ItemHeight;
			// Visible rows come from the list height, e.g. 248 / 16 = 15; a zero row height reads
			// nothing.
			var count = itemHeight != 0 ? _suggestionsListBox.Height / itemHeight : 0;

			for (var i = 0; i < count; i++)
			{
				if (_stopReadAllVisible || _suggestionsListBox.Items.Count == 0)
					break;

				var speakTheWord = _suggestionsListBox.Items[i + top].ToString();

				// An empty item text ends the read-out.
				if (string.IsNullOrEmpty(speakTheWord))
					break;

				// Refresh the list to maintain visual awareness of the current word being spoken
				_suggestionWordBeingSpoken = speakTheWord;
				_suggestionsListBox.Refresh();

				// Each word waits at most 100 * 25 ms = 2.5 s for the speaker to clear
				// WaitOnNextSpeakWordRequest, then moves on anyway; the UI keeps running meanwhile,
				// so a key can stop the read-out.
				var checkCount = 100;
				if (SpeakMe != null)
				{
					WaitOnNextSpeakWordRequest = true;
					SpeakMe?.Invoke(speakTheWord);

					while (WaitOnNextSpeakWordRequest && checkCount > 0)
					{
						await Task.Delay(25);
						checkCount--;
					}
				}

			}

			// Resets both the stop flag and the highlight so the next read-out starts clean and
			// rows draw normally.
			_stopReadAllVisible = false;
			_suggestionWordBeingSpoken = string.Empty;

			// Refresh the list to ensure the word being spoken has been cleared else normal processing will not work
			_suggestionsListBox.Refresh();
		}

		#endregion

		#region Designer

		protected override void Dispose(bool disposing)
		{
			// components owns the context menu and tooltip created with it, so disposing it
			// releases them with the form.
			if (disposing && components != null)
				components.Dispose();

			base.Dispose(disposing);
		}

		/// <summary>
		/// Builds the controls, menu tree and designer defaults; the constructor then replaces the
		/// form size, border style and opacity set here.
		/// </summary>
		private void InitializeComponent()
		{
			components = new Container();
			_suggestionsListBox = new CustomListBox();
			_contextMenuStrip = new ContextMenuStrip(components);
			_trainToolStripMenuItem = new ToolStripMenuItem();
			_showWordListDefinitionToolStripMenuItem = new ToolStripMenuItem();
			_positionToolStripMenuItem = new ToolStripMenuItem();
			_positionUnderCurrentWordToolStripMenuItem = new ToolStripMenuItem();
			_positionAfterCurrentWordToolStripMenuItem = new ToolStripMenuItem();
			_positionSetFixedToolStripMenuItem = new ToolStripMenuItem();
			_opacityToolStripMenuItem = new ToolStripMenuItem();
			_increaseOpacityToolStripMenuItem = new ToolStripMenuItem();
			_decreaseOpacityToolStripMenuItem = new ToolStripMenuItem();
			_borderToolStripMenuItem = new ToolStripMenuItem();
			_selectKeyToolStripMenuItem = new ToolStripMenuItem();
			_setSelectKeyDownArrowToolStripMenuItem = new ToolStripMenuItem();
			_setSelectKeyCtrlDownArrowToolStripMenuItem = new ToolStripMenuItem();
			_escapeClosesListWindowToolStripMenuItem = new ToolStripMenuItem();
			_readVisibleWordsToolStripMenuItem = new ToolStripMenuItem();
			_moveToFixedPositionLabel = new Label();
			_toolTip = new ToolTip(components);
			_showWordSelectionHotKeyToolStripMenuItem = new ToolStripMenuItem();
			_contextMenuStrip.SuspendLayout();
			SuspendLayout();

			// _suggestionsListBox
			_suggestionsListBox.BorderStyle = BorderStyle.None;
			_suggestionsListBox.FormattingEnabled = true;
			_suggestionsListBox.Location = new Point(0, 1);
			_suggestionsListBox.Name = "_suggestionsListBox";
			_suggestionsListBox.Size = new Size(215, 169);
			_suggestionsListBox.TabIndex = 0;
			_suggestionsListBox.SelectedValueChanged += _suggestionsListBox_SelectedValueChanged;
			_suggestionsListBox.KeyDown += _suggestionsListBox_KeyDown;
			_suggestionsListBox.MouseDoubleClick += _suggestionsListBox_MouseDoubleClick;
			_suggestionsListBox.MouseDown += _suggestionsListBox_MouseDown;

			// _contextMenuStrip
			_contextMenuStrip.Items.AddRange(new ToolStripItem[]
			{
				_trainToolStripMenuItem,
				_showWordListDefinitionToolStripMenuItem,
				_positionToolStripMenuItem,
				_opacityToolStripMenuItem,
				_borderToolStripMenuItem,
				_selectKeyToolStripMenuItem,
				_escapeClosesListWindowToolStripMenuItem,
				_readVisibleWordsToolStripMenuItem,
				_showWordSelectionHotKeyToolStripMenuItem
			});
			_contextMenuStrip.Name = "_contextMenuStrip";
			_contextMenuStrip.Size = new Size(232, 224);

			// _trainToolStripMenuItem
			_trainToolStripMenuItem.Name = "_trainToolStripMenuItem";
			_trainToolStripMenuItem.Size = new Size(231, 22);
			_trainToolStripMenuItem.Text = "Train";
			_trainToolStripMenuItem.Click += _trainToolStripMenuItem_Click;

			// _showWordListDefinitionToolStripMenuItem
			_showWordListDefinitionToolStripMenuItem.Name = "_showWordListDefinitionToolStripMenuItem";
			_showWordListDefinitionToolStripMenuItem.Size = new Size(231, 22);
			_showWordListDefinitionToolStripMenuItem.Text = "Show Word List Definition";
			_showWordListDefinitionToolStripMenuItem.Click += _showWordListDefinitionToolStripMenuItem_Click;

			// _positionToolStripMenuItem
			_positionToolStripMenuItem.DropDownItems.AddRange(new ToolStripItem[]
			{
				_positionUnderCurrentWordToolStripMenuItem,
				_positionAfterCurrentWordToolStripMenuItem,
				_positionSetFixedToolStripMenuItem
			});
			_positionToolStripMenuItem.Name = "_positionToolStripMenuItem";
			_positionToolStripMenuItem.Size = new Size(231, 22);
			_positionToolStripMenuItem.Text = "Position";

			// _positionUnderCurrentWordToolStripMenuItem
			_positionUnderCurrentWordToolStripMenuItem.CheckOnClick = true;
			_positionUnderCurrentWordToolStripMenuItem.Name = "_positionUnderCurrentWordToolStripMenuItem";
			_positionUnderCurrentWordToolStripMenuItem.Size = new Size(181, 22);
			_positionUnderCurrentWordToolStripMenuItem.Text = "Under Current Word";
			_positionUnderCurrentWordToolStripMenuItem.Click += _positionUnderCurrentWordToolStripMenuItem_Click;

			// _positionAfterCurrentWordToolStripMenuItem
			_positionAfterCurrentWordToolStripMenuItem.CheckOnClick = true;
			_positionAfterCurrentWordToolStripMenuItem.Name = "_positionAfterCurrentWordToolStripMenuItem";
			_positionAfterCurrentWordToolStripMenuItem.Size = new Size(181, 22);
			_positionAfterCurrentWordToolStripMenuItem.Text = "After Current Word";
			_positionAfterCurrentWordToolStripMenuItem.Click += _positionAfterCurrentWordToolStripMenuItem_Click;

			// _positionSetFixedToolStripMenuItem
			_positionSetFixedToolStripMenuItem.Name = "_positionSetFixedToolStripMenuItem";
			_positionSetFixedToolStripMenuItem.Size = new Size(181, 22);
			_positionSetFixedToolStripMenuItem.Text = "Set Fixed Position";
			_positionSetFixedToolStripMenuItem.Click += _positionSetFixedToolStripMenuItem_Click;

			// _opacityToolStripMenuItem
			_opacityToolStripMenuItem.DropDownItems.AddRange(new ToolStripItem[]
			{
				_increaseOpacityToolStripMenuItem,
				_decreaseOpacityToolStripMenuItem
			});
			_opacityToolStripMenuItem.Name = "_opacityToolStripMenuItem";
			_opacityToolStripMenuItem.Size = new Size(231, 22);
			_opacityToolStripMenuItem.Text = "Opacity";

			// _increaseOpacityToolStripMenuItem
			_increaseOpacityToolStripMenuItem.Name = "_increaseOpacityToolStripMenuItem";
			_increaseOpacityToolStripMenuItem.Size = new Size(121, 22);
			_increaseOpacityToolStripMenuItem.Text = "Increase";
			_increaseOpacityToolStripMenuItem.Click += _increaseOpacityToolStripMenuItem_Click;

			// _decreaseOpacityToolStripMenuItem
			_decreaseOpacityToolStripMenuItem.Name = "_decreaseOpacityToolStripMenuItem";
			_decreaseOpacityToolStripMenuItem.Size = new Size(121, 22);
			_decreaseOpacityToolStripMenuItem.Text = "Decrease";
			_decreaseOpacityToolStripMenuItem.Click += _decreaseOpacityToolStripMenuItem_Click;

			// _borderToolStripMenuItem
			_borderToolStripMenuItem.Name = "_borderToolStripMenuItem";
			_borderToolStripMenuItem.Size = new Size(231, 22);
			_borderToolStripMenuItem.Text = "Border";
			_borderToolStripMenuItem.Click += _borderToolStripMenuItem_Click;

			// _selectKeyToolStripMenuItem
			_selectKeyToolStripMenuItem.DropDownItems.AddRange(new ToolStripItem[]
			{
				_setSelectKeyDownArrowToolStripMenuItem,
				_setSelectKeyCtrlDownArrowToolStripMenuItem
			});
			_selectKeyToolStripMenuItem.Name = "_selectKeyToolStripMenuItem";
			_selectKeyToolStripMenuItem.Size = new Size(231, 22);
			_selectKeyToolStripMenuItem.Text = "Set Select Key";

			// _setSelectKeyDownArrowToolStripMenuItem
			_setSelectKeyDownArrowToolStripMenuItem.Name = "_setSelectKeyDownArrowToolStripMenuItem";
			_setSelectKeyDownArrowToolStripMenuItem.Size = new Size(173, 22);
			_setSelectKeyDownArrowToolStripMenuItem.Text = "Down Arrow";
			_setSelectKeyDownArrowToolStripMenuItem.Click += _setSelectKeyDownArrowToolStripMenuItem_Click;

			// _setSelectKeyCtrlDownArrowToolStripMenuItem
			_setSelectKeyCtrlDownArrowToolStripMenuItem.Name = "_setSelectKeyCtrlDownArrowToolStripMenuItem";
			_setSelectKeyCtrlDownArrowToolStripMenuItem.Size = new Size(173, 22);
			_setSelectKeyCtrlDownArrowToolStripMenuItem.Text = "Ctrl + Down Arrow";
			_setSelectKeyCtrlDownArrowToolStripMenuItem.Click += _setSelectKeyCtrlDownArrowToolStripMenuItem_Click;

			// _escapeClosesListWindowToolStripMenuItem
			_escapeClosesListWindowToolStripMenuItem.Name = "_escapeClosesListWindowToolStripMenuItem";
			_escapeClosesListWindowToolStripMenuItem.Size = new Size(231, 22);
			_escapeClosesListWindowToolStripMenuItem.Text = "Escape Closes List Window";
			_escapeClosesListWindowToolStripMenuItem.Click += _escapeClosesListWindowToolStripMenuItem_Click;

			// _readVisibleWordsToolStripMenuItem
			_readVisibleWordsToolStripMenuItem.Name = "_readVisibleWordsToolStripMenuItem";
			_readVisibleWordsToolStripMenuItem.Size = new Size(231, 22);
			_readVisibleWordsToolStripMenuItem.Text = "Read Visible Words";
			_readVisibleWordsToolStripMenuItem.Click += _readVisibleWordsToolStripMenuItem_Click;

			// _moveToFixedPositionLabel
			_moveToFixedPositionLabel.BackColor = SystemColors.MenuHighlight;
			_moveToFixedPositionLabel.FlatStyle = FlatStyle.Flat;
			_moveToFixedPositionLabel.Location = new Point(-3, 1);
			_moveToFixedPositionLabel.Name = "_moveToFixedPositionLabel";
			_moveToFixedPositionLabel.Size = new Size(366, 23);
			_moveToFixedPositionLabel.TabIndex = 1;
			_moveToFixedPositionLabel.Text = "Move to Position";
			_moveToFixedPositionLabel.TextAlign = ContentAlignment.MiddleCenter;
			_moveToFixedPositionLabel.DoubleClick += _moveToFixedPositionLabel_DoubleClick;
			_moveToFixedPositionLabel.MouseDown += _moveToFixedPositionLabel_MouseDown;
			_moveToFixedPositionLabel.MouseHover += _moveToFixedPositionLabel_MouseHover;
			_moveToFixedPositionLabel.MouseMove += _moveToFixedPositionLabel_MouseMove;

			// _showWordSelectionHotKeyToolStripMenuItem
			_showWordSelectionHotKeyToolStripMenuItem.Name = "_showWordSelectionHotKeyToolStripMenuItem";
			_showWordSelectionHotKeyToolStripMenuItem.Size = new Size(231, 22);
			_showWordSelectionHotKeyToolStripMenuItem.Text = "Show Word Selection Hot Key";
			_showWordSelectionHotKeyToolStripMenuItem.Click += _showWordSelectionHotKeyToolStripMenuItem_Click;

			// WordPredictionSuggestions
			AutoScaleDimensions = new SizeF(6F, 13F);
			AutoScaleMode = AutoScaleMode.Font;
			BackColor = SystemColors.Window;
			ClientSize = new Size(350, 289);
			ControlBox = false;
			Controls.Add(_moveToFixedPositionLabel);
			Controls.Add(_suggestionsListBox);
			FormBorderStyle = FormBorderStyle.FixedToolWindow;
			MaximizeBox = false;
			MinimizeBox = false;
			Name = "WordPredictionSuggestions";
			Opacity = 0.3;
			ShowIcon = false;
			ShowInTaskbar = false;
			SizeGripStyle = SizeGripStyle.Hide;
			StartPosition = FormStartPosition.Manual;
			TopMost = true;
			Activated += WordPredictionsSuggestions_Activated;
			Deactivate += WordPredictionsSuggestions_Deactivate;
			_contextMenuStrip.ResumeLayout(false);
			ResumeLayout(false);
		}

		#endregion
	}
}
