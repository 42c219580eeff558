/*
 * Lets a user set a grid pattern. Two grids of coloured cell buttons are built: one to enter the
 * pattern and one to confirm it. Each click appends a 1-based cell number to the list for that
 * grid. The constructors load the grid size, minimum length and quadrant colours over the named
 * pipe before building the buttons, because the layout depends on them. Saving checks the two
 * lists locally, sends the pattern as a comma-separated string and turns the returned code into a
 * message, and the window binds to its own dependency properties to show each state.
 */
using Fenrirex.Core;
using Fenrirex.WDA.CredentialProvider.Forms.EmbeddedResources;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Automation;
using System.Windows.Controls;
using System.Windows.Media;


namespace Fenrirex.WDA.CredentialProvider.Forms
{
    public partial class SetPatternDialog : Window
    {
        /// <summary>
        /// Sets how many cells each grid gets: 36 for SixBySix and 64 for EightByEight, split
        /// evenly across four quadrant panels.
        /// </summary>
        public enum GridSizeEnum
        {
            SixBySix,
            EightByEight
        }

        /// <summary>
        /// Quadrant colours applied when buttons are built. They are static, so colours loaded by
        /// one dialog instance stay in effect for later instances.
        /// </summary>
        private static SolidColorBrush TopLeftBrush = new SolidColorBrush(Color.FromRgb(236, 83, 32));
        private static SolidColorBrush TopRightBrush = new SolidColorBrush(Color.FromRgb(245, 185, 14));
        private static SolidColorBrush BottomLeftBrush = new SolidColorBrush(Color.FromRgb(5, 170, 233));
        private static SolidColorBrush BottomRightBrush = new SolidColorBrush(Color.FromRgb(127, 200, 44));

        /// <summary>
        /// Bound flags and text that switch the dialog between the instruction, error, progress and
        /// result views. The defaults give the instruction view with Save and Clear disabled.
        /// </summary>
        public static readonly DependencyProperty ShowErrorTextProperty = DependencyProperty.Register("ShowErrorText", typeof(bool), typeof(SetPatternDialog), new PropertyMetadata(false));
        public static readonly DependencyProperty ShowInstructionTextProperty = DependencyProperty.Register("ShowInstructionText", typeof(bool), typeof(SetPatternDialog), new PropertyMetadata(true));
        public static readonly DependencyProperty ShowProgressProperty = DependencyProperty.Register("ShowProgress", typeof(bool), typeof(SetPatternDialog), new PropertyMetadata(false));
        public static readonly DependencyProperty ShowResultProperty = DependencyProperty.Register("ShowResult", typeof(bool), typeof(SetPatternDialog), new PropertyMetadata(false));
        public static readonly DependencyProperty HideResultProperty = DependencyProperty.Register("HideResult", typeof(bool), typeof(SetPatternDialog), new PropertyMetadata(true));
        public static readonly DependencyProperty SaveButtonEnabledProperty = DependencyProperty.Register("SaveButtonEnabled", typeof(bool), typeof(SetPatternDialog), new PropertyMetadata(false));
        public static readonly DependencyProperty ClearButtonEnabledProperty = DependencyProperty.Register("ClearButtonEnabled", typeof(bool), typeof(SetPatternDialog), new PropertyMetadata(false));
        public static readonly DependencyProperty ErrorTextProperty = DependencyProperty.Register("ErrorText", typeof(string), typeof(SetPatternDialog), new PropertyMetadata(""));

        public bool ShowErrorText
        {
            get { return (bool)GetValue(ShowErrorTextProperty); }
            set { SetValue(ShowErrorTextProperty, value); }
        }

        public bool ShowInstructionText
        {
            get { return (bool)GetValue(ShowInstructionTextProperty); }
            set { SetValue(ShowInstructionTextProperty, value); }
        }

        public bool ShowResult
        {
            get { return (bool)GetValue(ShowResultProperty); }
            set { SetValue(ShowResultProperty, value); }
        }

        public bool HideResult
        {
            get { return (bool)GetValue(HideResultProperty); }
            set { SetValue(HideResultProperty, value); }
        }

        public bool ShowProgress
        {
            get { return (bool)GetValue(ShowProgressProperty); }
            set { SetValue(ShowProgressProperty, value); }
        }

        public bool SaveButtonEnabled
        {
            get { return (bool)GetValue(SaveButtonEnabledProperty); }
            set { SetValue(SaveButtonEnabledProperty, value); }
        }

        public bool ClearButtonEnabled
        {
            get { return (bool)GetValue(ClearButtonEnabledProperty); }
            set { SetValue(ClearButtonEnabledProperty, value); }
        }

        public string ErrorText
        {
            get { return (string)GetValue(ErrorTextProperty); }
            set
            {
                SetValue(ErrorTextProperty, value);
                // A null or empty message shows the instruction text again; any other text
                // replaces it with the error.
                ShowErrorText = !String.IsNullOrEmpty(value);
                ShowInstructionText = !ShowErrorText;
            }
        }
        private string _accountName;
        private GridSizeEnum _gridSize;

        /// <summary>
        /// Raw colour values from the service; only the first four entries are read.
        /// </summary>
        private List<int> _gridSettings;
        /// <summary>
        /// _pattern and _confirm hold the cell numbers clicked on the entry and confirmation grids,
        /// in click order. ClearPatterns replaces both with new lists.
        /// </summary>
        private List<int> _pattern;
        private List<int> _confirm;
        /// <summary>
        /// Default kept when the service reports zero or less, or when the lookup throws.
        /// </summary>
        private int _minimumPatternSize = 6;

        public SetPatternDialog(string accountName)
        {
            Common.Log.AddHeader1("SetPatternDialog Constructor");

            InitializeComponent();

            // Points the XAML bindings at this window's own dependency properties.
            this.DataContext = this;

            _accountName = accountName;

            // LoadValues must run before AddButtons, which reads _gridSize and the quadrant
            // brushes. ClearPatterns creates the lists that the click handlers append to.
            LoadValues();

            ClearPatterns();

            AddButtons(TopLeft, TopRight, BottomLeft, BottomRight, false, _gridSize);
            AddButtons(TopLeft2, TopRight2, BottomLeft2, BottomRight2, true, _gridSize);
        }

        public SetPatternDialog(string accountName, ServiceNamedPipe namedPipe)
        {
            Common.Log.AddHeader1("SetPatternDialog Constructor (named pipe)");

            InitializeComponent();

            // The pipe must be set up before LoadValues, which queries it through
            // Common.NamedPipe.
            Common.InitialiseNamedPipe(namedPipe);

            this.DataContext = this;

            _accountName = accountName;

            LoadValues();

            ClearPatterns();

            AddButtons(TopLeft, TopRight, BottomLeft, BottomRight, false, _gridSize);
            AddButtons(TopLeft2, TopRight2, BottomLeft2, BottomRight2, true, _gridSize);
        }

        private void LoadValues()
        {
            try
            {
                // Only a reported size of 8 gives the 8 x 8 grid, and any other value gives 6 x 6.
                // If the call throws, the field keeps its default, SixBySix.
                _gridSize = Common.NamedPipe.GetUserPatternChangeGridSize(_accountName) == 8 ? GridSizeEnum.EightByEight : GridSizeEnum.SixBySix;
                int minimumPatternSize = Common.NamedPipe.GetMinimumPatternSize(_accountName);
                if (minimumPatternSize > 0)
                {
                    _minimumPatternSize = minimumPatternSize;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($@"An exception occurred setting grid colors. {ex}", true, nameof(LoadValues));
            }

            try
            {
                _gridSettings = Common.NamedPipe.GetGridSettings();
                if (_gridSettings is not null && _gridSettings.Count >= 4)
                {
                    // Indexes 0 to 3 are top-left, top-right, bottom-left and bottom-right. All
                    // four brushes are built before any static brush is replaced, so a failure
                    // part way through keeps the previous colours.
                    var topLeftBrush = Common.GetSolidBrush(_gridSettings[0]);
                    var topRightBrush = Common.GetSolidBrush(_gridSettings[1]);
                    var bottomLeftBrush = Common.GetSolidBrush(_gridSettings[2]);
                    var bottomRightBrush = Common.GetSolidBrush(_gridSettings[3]);

                    TopLeftBrush = topLeftBrush;
                    TopRightBrush = topRightBrush;
                    BottomLeftBrush = bottomLeftBrush;
                    BottomRightBrush = bottomRightBrush;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($@"An exception occurred setting grid colors. {ex}", true, nameof(LoadValues));
            }
        }



        /// <summary>
        /// Places cells in row-major order over the whole grid. Each grid row is split at its
        /// middle: the first numOfButtonsInRow cells go to the left panel and the next to the
        /// right, and the first halfNumOfButtons cells fill the top panels. Example for 6 x 6 with
        /// i = 7: half = 7 / 3 = 2, which is even, and 7 &lt; 18, so the cell goes to topLeft with
        /// TopLeftBrush. (7 + 1) % 3 is not 0, so it keeps a 1-pixel right gap.
        /// </summary>
        private void AddButtons(Panel topLeft, Panel topRight, Panel bottomLeft, Panel bottomRight, bool confirm, GridSizeEnum gridSize)
        {
            // 0 = 6 x 6, 1 = 8 x 8
            int numOfButtons = gridSize == GridSizeEnum.SixBySix ? 36 : 64;
            int halfNumOfButtons = gridSize == GridSizeEnum.SixBySix ? 18 : 32;
            int numOfButtonsInRow = gridSize == GridSizeEnum.SixBySix ? 3 : 4;
            // Indexes from halfNumOfButtonsInRow up to halfNumOfButtonsInRowPlus - 1 are the last
            // row of the top half: 12 to 17 for 6 x 6, and 24 to 31 for 8 x 8.
            int halfNumOfButtonsInRow = gridSize == GridSizeEnum.SixBySix ? 12 : 24;
            int halfNumOfButtonsInRowPlus = gridSize == GridSizeEnum.SixBySix ? 18 : 32;

            int i = 0;
            Thickness margin = new Thickness(0, 0, 0, 0);

            while (i < numOfButtons)
            {
                var button = new Button();
                Panel? pan;
                SolidColorBrush? br;
                int half = i / numOfButtonsInRow;
                if (i < halfNumOfButtons)
                {
                    pan = half % 2 == 0 ? topLeft : topRight;
                    br = half % 2 == 0 ? TopLeftBrush : TopRightBrush;
                }
                else
                {
                    pan = half % 2 == 0 ? bottomLeft : bottomRight;
                    br = half % 2 == 0 ? BottomLeftBrush : BottomRightBrush;
                }
                Thickness thickness = new Thickness(0, 0, 1, 1);
                // Removes the right gap on the last cell of each quadrant row.
                if ((i + 1) % numOfButtonsInRow == 0)
                {
                    thickness.Right = 0;
                }
                // Removes the bottom gap on the last row of the top quadrants.
                if (i >= halfNumOfButtonsInRow && i < halfNumOfButtonsInRowPlus)
                {
                    thickness.Bottom = 0;
                }

                button.Margin = thickness;
                button.BorderThickness = margin;
                // Each cell takes an equal share of its panel's set Width and Height, minus 1 for
                // the gap.
                button.Width = (pan.Width / numOfButtonsInRow) - 1;
                button.Height = (pan.Height / numOfButtonsInRow) - 1;
                button.Background = br;
                // The accessible name is the lower-cased cell label followed by the 0-based index.
                AutomationProperties.SetName(button, $"{Resource.CellName.ToLower()} {i}");

                // Copies i so each handler keeps its own index. Because i is declared outside the
                // loop, capturing it directly would give every button its final value.
                int index = i;

                button.Click += (object sender, RoutedEventArgs e) =>
                {
                    ClickButton(index, confirm);
                };

                pan.Children.Add(button);
                i++;
            }
        }

        /// <summary>
        /// Appends the 1-based cell number to the entry or confirmation list. Both button states
        /// are recomputed only from the entry list, even for clicks on the confirmation grid.
        /// </summary>
        private void ClickButton(int index, bool confirm)
        {
            var pattern = confirm ? _confirm : _pattern;

            pattern.Add((index + 1));

            SaveButtonEnabled = _pattern.Count() >= _minimumPatternSize;
            ClearButtonEnabled = _pattern.Count() > 0;
        }

        private async void SaveButton_Click(object sender, RoutedEventArgs e)
        {
            Common.Log.AddHeader1("SaveButton_Click");

            ErrorText = "";

            // Empty lists keep what was entered. The length and mismatch failures below clear both
            // grids.
            if (_pattern.Count() == 0 || _confirm.Count() == 0)
            {
                ErrorText = Resource.PatternValidateEnterPattern;
                return;
            }

            if (_pattern.Count() < _minimumPatternSize)
            {
                ErrorText = Resource.PatternValidateMinimumLength.Replace("{length}", _minimumPatternSize.ToString());
                ClearPatterns();
                return;
            }

            // Order counts: the same cells clicked in a different order do not match.
            if (!_pattern.SequenceEqual(_confirm))
            {
                ErrorText = Resource.PatternValidateNoMatch;
                ClearPatterns();
                return;
            }

            try
            {
                ShowInstructionText = false;
                ShowProgress = true;

                HideResult = false;

                // Awaiting yields to the dispatcher, so the progress view can be drawn before the
                // pipe call. That call runs on the UI thread after the await.
                await Task.Delay(500);

                // Sends the grid side (8 or 6) and the cells as a comma list. For example, cells
                // 1, 2, 3, 9, 15 and 21 are sent as "1,2,3,9,15,21".
                int patternChangeResult = Common.NamedPipe.PINgridChangePattern(_accountName, _gridSize == GridSizeEnum.EightByEight ? 8 : 6, String.Join(",", _pattern));
                ComplexityCheckReturnCodes ret = (ComplexityCheckReturnCodes)patternChangeResult;

                // Success returns before the shared cleanup, leaving the result view shown.
                if (ret == ComplexityCheckReturnCodes.Success)
                {
                    ShowResult = true;
                    ShowProgress = false;
                    return;
                }
                else if (ret == ComplexityCheckReturnCodes.Exception || ret == ComplexityCheckReturnCodes.HashParameterValidationError || ret == ComplexityCheckReturnCodes.HashGenerationError || ret == ComplexityCheckReturnCodes.VaultDecryptionError)
                {
                    ErrorText = Resource.PatternValidateInternalError;
                }
                else if (ret == ComplexityCheckReturnCodes.FailedContainsDigits || ret == ComplexityCheckReturnCodes.FailedContainsLowercase || ret == ComplexityCheckReturnCodes.FailedContainsPunctuation || ret == ComplexityCheckReturnCodes.FailedContainsUppercase)
                {
                    ErrorText = Resource.PatternValidateComplexity;
                }
                else if (ret == ComplexityCheckReturnCodes.TooSoon)
                {
                    ErrorText = Resource.PatternValidateChangedRecently;
                }
                else if (ret == ComplexityCheckReturnCodes.HistoryUsed)
                {
                    ErrorText = Resource.PatternValidateHistoryUsed;
                }
                else if (ret == ComplexityCheckReturnCodes.FailedMinimumLength)
                {
                    ErrorText = Resource.PatternValidateInvalidLength;
                }
            }
            catch (Exception ex)
            {
                ErrorText = Resource.PatternValidateInternalError;
                Common.Log.AddText($@"An exception occurred saving a grid pattern. {ex}", true, nameof(SaveButton_Click));
            }
            // Failures reach this point, including exceptions: progress is hidden, the result area
            // is hidden again and both grids are cleared for a new attempt.
            ShowProgress = false;

            HideResult = true;
            ClearPatterns();
        }

        private void ClearButton_Click(object sender, RoutedEventArgs e)
        {
            ClearPatterns();
            // Clearing the message also brings back the instruction text through the ErrorText
            // setter.
            ErrorText = "";
        }

        private void ClearPatterns()
        {
            _pattern = new List<int>();
            _confirm = new List<int>();

            SaveButtonEnabled = false;
            ClearButtonEnabled = false;
        }

        private void CloseButton_Click(object sender, RoutedEventArgs e)
        {
            Common.Log.AddHeader2("CloseButton_Click");

            Common.Log.AddText("Setting Dialog Result to true", true, nameof(CloseButton_Click));

            // Setting DialogResult closes a window opened with ShowDialog and returns true to the
            // caller.
            this.DialogResult = true;
        }
    }
}
