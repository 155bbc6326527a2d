/*
 * Dialog state for configuring a mock real-time tick source. At construction it reads the source's
 * pump frequency, tick mode and tick list, and on OK it writes the user's edits back. The load
 * command asks for a file through the dialog service, takes the lines between the first START and
 * first END marker lines, joins them, and parses them as a JSON list of messages. Delay and mode
 * are always written back on OK. The tick list is written back only after a file load succeeded,
 * which the dirty flag tracks. Cancel keeps the base hook and writes nothing.
 */
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.IEnumerableExtensions;
using static BelreVo.Platform.Application.ICS.General.FileChooser;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.RealTime;
using BelreVo.Platform.Application.ICS.Model;
using GalaSoft.MvvmLight.Command;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Windows;
using System.Windows.Input;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs
{
    public class MockRealTimeControllerViewModel : BaseDialogViewModel
    {
        /// <summary>
        /// These bounds are exposed for the view and are not applied to TickDelay here.
        /// </summary>
        private const int _minTickDelay = 1;
        private const int _maxTickDelay = 10000;

        private readonly ObservableProperty<int> _tickDelay;
        private readonly ObservableProperty<MockTickMode> _tickMode;
        private readonly RelayCommand _loadTickFileCommand;
        private readonly ObservableProperty<IEnumerable<SerializableRTMessage>> _tickList;

        /// <summary>
        /// Set only by a successful file load, so OK does not push back the list it first read
        /// unchanged.
        /// </summary>
        private bool _tickListDirty;

        public ICommand LoadTickFileCommand
        {
            get
            {
                return _loadTickFileCommand;
            }
        }

        public int MinTickDelay
        {
            get
            {
                return _minTickDelay;
            }
        }

        public int MaxTickDelay
        {
            get
            {
                return _maxTickDelay;
            }
        }

        public IEnumerable<SerializableRTMessage> TickList
        {
            get
            {
                return _tickList.Value;
            }
            private set
            {
                _tickList.Value = value;
            }
        }

        /// <summary>
        /// Static list of the MockTickMode values, for a selection control.
        /// </summary>
        public static IEnumerable<MockTickMode> TickModeOptions
        {
            get
            {
                return typeof(MockTickMode).EnumAsEnumerable<MockTickMode>();
            }
        }

        public int TickDelay
        {
            get
            {
                return _tickDelay.Value;
            }
            set
            {
                _tickDelay.Value = value;
            }
        }

        public MockTickMode TickMode
        {
            get
            {
                return _tickMode.Value;
            }
            set
            {
                _tickMode.Value = value;
            }
        }

        private void LoadTickFileCommandHandler()
        {
            IDialogServices dialogService = Services.GetServiceOrThrow<IDialogServices>();
            string path = dialogService.LaunchFileChooser(new FileType[] { FileType.TICK }, DialogType.Open);

            // A null or empty path ends the load with nothing changed.
            if (String.IsNullOrEmpty(path))
            {
                return;
            }

            try
            {
                var fileContents = File.ReadAllLines(path);

                StringBuilder sb = new StringBuilder();

                int startLineIndex = fileContents.FirstIndexOf(line => String.Equals(line, "START", StringComparison.OrdinalIgnoreCase));
                int endLineIndex = fileContents.FirstIndexOf(line => String.Equals(line, "END", StringComparison.OrdinalIgnoreCase));

                if (endLineIndex == -1 || startLineIndex == -1)
                {
                    dialogService.LaunchMessageBox("Invalid Tick File selected", MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }

                // Any line after the first END means more content follows. For example, 6 lines
                // with END at index 3 show this notice, and loading still goes on.
                if (endLineIndex != fileContents.Length - 1)
                {
                    dialogService.LaunchMessageBox("The Tick File you loaded has more than one run of ticks recorded in it. Only the first run will be loaded.", MessageBoxButton.OK, MessageBoxImage.Information);
                }

                for (int i = startLineIndex + 1; i < endLineIndex; ++i)
                {
                    // Lines are appended with no separator, so the JSON must still parse once its
                    // lines are joined end to end.
                    sb.Append(fileContents[i]);
                }

                // Any read or parse exception jumps to the catch, leaving TickList and the dirty
                // flag as they were.
                var tickListValue = JsonConvert.DeserializeObject<List<SerializableRTMessage>>(sb.ToString());
                TickList = tickListValue;
                _tickListDirty = true;
            }
            catch (Exception ex)
            {
                dialogService.LaunchMessageBox(String.Format("Tried to load an invalid file for your tick list\n{0}", ex), MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        public MockRealTimeControllerViewModel(IServiceProvider services) : base(services)
        {
            MockFdfClassWrapper rtFdfClass = services.GetServiceOrThrow<MockFdfClassWrapper>();

            // The same service is fetched again in OnOkayClick to write the values back.
            _tickDelay = CreateProperty("TickDelay", (Int32)rtFdfClass.PumpFrequency);
            _tickMode = CreateProperty("TickMode", rtFdfClass.TickMode);
            _tickList = CreateProperty<IEnumerable<SerializableRTMessage>>("TickList", rtFdfClass.GetTickList());
            _loadTickFileCommand = new RelayCommand(LoadTickFileCommandHandler);

            Width = 500;
            Height = 700;
        }

        /// <summary>
        /// Always returns true, so the shell closes the dialog after writing the settings.
        /// </summary>
        public override bool OnOkayClick()
        {
            MockFdfClassWrapper rtFdfClass = Services.GetServiceOrThrow<MockFdfClassWrapper>();
            rtFdfClass.PumpFrequency = TickDelay;
            rtFdfClass.TickMode = TickMode;

            if (_tickListDirty)
            {
                rtFdfClass.SetTickList(TickList);
            }

            return true;
        }
    }
}
