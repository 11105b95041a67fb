/*
 * Holds a dial pad's state as dependency properties: the typed number, whether the pad is shown,
 * and whether keys are sent as DTMF tones. AddNumberCommand appends key presses to Number.
 * CloseDialPadCommand clears the number and hides the pad. DialCommand forwards its parameter to
 * the remote dial command passed to the constructor. In DTMF mode, every change to Number sends
 * its last character through DialCommand straight away. The commands exist only when that
 * constructor is used; the parameterless one leaves them null.
 */
using System.Linq;
using System.Windows;
using Brush = System.Windows.Media.Brush;
using System.Windows.Media;

namespace Interface.ViewModel
{
    public class DialPadVM : ViewModelBase
    {
        /// <summary>
        /// Disposed in Dispose together with the commands this view model builds, so it is unusable
        /// afterwards.
        /// </summary>
        MvvmCommand _remoteDialCommand;

        public string Number
        {
            get { return (string)GetValue(NumberProperty); }
            set
            {
                SetValue(NumberProperty, value);
            }
        }
        public static readonly DependencyProperty NumberProperty =
        DependencyProperty.Register("Number", typeof(string), typeof(DialPadVM), new PropertyMetadata("",
            new PropertyChangedCallback((s, e) =>
            {
                var thisObj = s as DialPadVM;
                if (thisObj != null)
                {
                    // DTMF must be turned on before digits are typed; digits already in Number are
                    // not sent when it is switched on later.
                    if (thisObj.DTMF)
                    {
                        // DTMF tones as this number is typed in, get the last character in the string, and send it as a dtmf tone
                        char character = e.NewValue.ToString().LastOrDefault();
                        // Only the last character is sent: setting Number from "" to "12" in one
                        // step sends '2' alone. Clearing to "" yields '\0' and sends nothing. This
                        // needs DialCommand, which exists only with the remote-command
                        // constructor.
                        if (character != default(char))
                            thisObj.DialCommand.Execute(character);
                    }
                }
            })));

        public bool ShowDialPad
        {
            get { return (bool)GetValue(ShowDialPadProperty); }
            set { SetValue(ShowDialPadProperty, value); }
        }
        public static readonly DependencyProperty ShowDialPadProperty =
        DependencyProperty.Register("ShowDialPad", typeof(bool), typeof(DialPadVM), new PropertyMetadata(false));

        public MvvmCommand AddNumberCommand
        {
            get { return (MvvmCommand)GetValue(AddNumberCommandProperty); }
            set { SetValue(AddNumberCommandProperty, value); }
        }
        public static readonly DependencyProperty AddNumberCommandProperty =
        DependencyProperty.Register("AddNumberCommand", typeof(MvvmCommand), typeof(DialPadVM));

        public MvvmCommand CloseDialPadCommand
        {
            get { return (MvvmCommand)GetValue(CloseDialPadCommandProperty); }
            set { SetValue(CloseDialPadCommandProperty, value); }
        }
        public static readonly DependencyProperty CloseDialPadCommandProperty =
        DependencyProperty.Register("CloseDialPadCommand", typeof(MvvmCommand), typeof(DialPadVM));

        public MvvmCommand DialCommand
        {
            get { return (MvvmCommand)GetValue(DialCommandProperty); }
            set { SetValue(DialCommandProperty, value); }
        }
        public static readonly DependencyProperty DialCommandProperty =
        DependencyProperty.Register("DialCommand", typeof(MvvmCommand), typeof(DialPadVM));

        public bool DTMF
        {
            get { return (bool)GetValue(DTMFProperty); }
            set { SetValue(DTMFProperty, value); }
        }
        public static readonly DependencyProperty DTMFProperty =
        DependencyProperty.Register("DTMF", typeof(bool), typeof(DialPadVM), new PropertyMetadata(false));


        public DialPadVM()
        {
            // The value equals the property's default, so no change callback runs.
            Number = "";
        }

        public DialPadVM(MvvmCommand remoteDialCommand)
        {
            Number = "";
            _remoteDialCommand = remoteDialCommand;
            SetupCommands();
        }


        private void SetupCommands()
        {
            AddNumberCommand = new MvvmCommand(parameter =>
            {
                // Appends the key's text, so a parameter of 7 turns "12" into "127". In DTMF mode
                // this also sends '7' through the Number callback.
                Number += parameter.ToString();
            },
            parameter2 =>
            {
                return true;
            });

            CloseDialPadCommand = new MvvmCommand(parameter =>
            {
                // Number is cleared before hiding, so the pad reopens empty. The empty value sends
                // no tone.
                Number = "";
                ShowDialPad = false;
            },
            parameter2 =>
            {
                return true;
            });

            // Reached both from the view's dial action and from the DTMF callback. No can-execute
            // delegate is given, unlike the two commands above.
            DialCommand = new MvvmCommand(parameter =>
            {
                // This paramater may be a whole number or a single dtmf character
                _remoteDialCommand.Execute(parameter);
            });
        }

        public override void Dispose()
        {
            // Null-conditional calls cover the parameterless constructor, where no commands were
            // created.
            AddNumberCommand?.Dispose();
            CloseDialPadCommand?.Dispose();
            DialCommand?.Dispose();
            _remoteDialCommand?.Dispose();
            base.Dispose();
        }
    }
}
