using System;
using System.Collections;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
using JalreTia;
using JalreTia.Managers;
using SerialReader.Hook;

namespace SerialReader
{
    public partial class SerialReader
    {
        private void SetTextToActiveControl(string text)
        {
            if (text.Length<1) return;
            switch (Interface)
            {
                case Interfaces.Serial:
                    break;
                case Interfaces.USB_COM:
                    break;
                case Interfaces.Terminal:
                    break;
                case Interfaces.Lightnings:
                    break;
                case Interfaces.Serial_VirtualCOM:
                    break;
                case Interfaces.Serial_PL2303:
                    break;
                case Interfaces.Serial_USB2COM:
                    break;
                case Interfaces.PS2:
                    break;
                case Interfaces.Keyboard:
                    break;
                case Interfaces.USB:
                    string[] received = text.Replace("NumPad", "").Replace("Return", "").Replace("LMenu", Convert.ToChar(2).ToString()).Split(Convert.ToChar(2));
                    text = text.Replace("LMenu", "").Replace("NumPad", "").Replace("Return", "");
                    char[] receivedC = new char[received.Length - 1];
                    for (int i = 0; i < receivedC.Length; i++)
                    {
                        byte tempChar;
                        if (byte.TryParse(received[i+1], out tempChar))
                            receivedC[i] = Convert.ToChar(tempChar);
                    }
                    text = "";
                    for (int i = 0; i < receivedC.Length; i++)
                    {
                        text += FilteredSymbol(receivedC[i]);
                    }
                    break;
                case Interfaces.SerialHex:
                    string hexOutput = "";
                    foreach (char chr in text){
                        hexOutput += String.Format("{0:X2}", (Byte)chr);
                    }
                    text = hexOutput;
                    break;
                default:
                    break;
            }

            if (text.Length < 1) return;
            //Replacing String
            replacingString = ReplacingString == "<Default>" ? "" : ReplacingString;
            replacementString = ReplacementString == "<Default>" ? "" : ReplacementString;
            var strsToReplace = replacementString.Split(';');
            for (int i = 0; i < strsToReplace.Length; i++)
            {
                if (strsToReplace[i].Length > 0)
                {
                    var replacer = new Regex(strsToReplace[i]);
                    text = replacer.Replace(text, ReplacingString,1);
                }
            }
            if (text.Contains("<Default>")) text = text.Replace("<Default>","");
            if (text.Length < 1) return;

            // SubString
            if (StringStartIndex > 0) text = text.Length >= StringStartIndex ? text.Substring(StringStartIndex - 1) : "";
            if (text.Length < 1) return;
            if (StringLengthOut > 0) text = text.Length >= StringLengthOut ? text.Substring(0, StringLengthOut) : "";
            if (text.Length < 1) return;
            // Alternative Unloader
            if (AlternativeUnload)
            {
                try
                {
                    var number = 0L;
                    var cultures = System.Globalization.CultureInfo.InvariantCulture;
                    if (Int64.TryParse(text, System.Globalization.NumberStyles.HexNumber, cultures, out number))
                    {
                        text = number.ToString();
                    }
                }
                catch (Exception ex)
                {
                    Logger.RegisterMessage(this, ex.Message);
                }

            }
            // Text Emul
            if (keyboardHook) StopHook();
            if (UsePredictorKey && PredictorKey != Keys.None)
            {
                for (int i = 0; i < PredictorKeyCount; i++)
                {
                    _keyboardInput.PressKey(PredictorKey);
                }
            }
            if (UseExtraSymbols)
            {
                GetSpecialSymbols();
                var rE = (IEnumerator)prefixKeys.GetEnumerator();
                rE.Reset();
                for (int i = 0; i < prefix.Length; i++)
                {
                    switch (prefix[i])
                    {
                        case '~':
                            {
                                if (prefixKeys.Count > 0)
                                {
                                    _keyboardInput.PressKey(prefixKeys[i]);
                                }
                                break;
                            }
                        case '|':
                            {
                                if (prefixSleeps.Count > 0)
                                {
                                    Thread.Sleep(prefixSleeps[i]*10);
                                }
                                break;
                            }
                        default:
                            {
                                KBDEmul(prefix[i]);
                                break;
                            }
                    }
                    Thread.Sleep(10);
                }
            }
            for (int i = 0; i < text.Length; i++)
            {
                KBDEmul(text[i]);
            }
            if (UseExtraSymbols)
            {
                var rE = (IEnumerator)suffixKeys.GetEnumerator();
                rE.Reset();
                for (int i = 0; i < suffix.Length; i++)
                {
                    switch (suffix[i])
                    {
                        case '~':
                            {
                                if (suffixKeys.Count > 0)
                                {
                                    _keyboardInput.PressKey(suffixKeys[i]);
                                }
                                break;
                            }
                        case '|':
                            {
                                if (suffixSleeps.Count > 0)
                                {
                                    Thread.Sleep(suffixSleeps[i]*10);
                                }
                                break;
                            }
                        default:
                            {
                                KBDEmul(suffix[i]);
                                break;
                            }
                    }
                    Thread.Sleep(10);
                }
            }
            if (UseTerminatorKey && TerminatorKey != Keys.None)
            {
                for (int i = 0; i < TerminatorKeyCount; i++)
                {
                    _keyboardInput.PressKey(TerminatorKey);
                }
            }
            if (UseEnter)
            {
                _keyboardInput.PressKey(Keys.Return);
            }
            if (keyboardHook) StartHook();
        }

        private void KBDEmul(char charToPress)
        {
            String s = charToPress.ToString().ToUpper();
            try
            {
                var k = (Keys)KC.ConvertFrom(s);
                _keyboardInput.PressKey(k);
                Logger.RegisterMessage(this, "Key !"+s+"! - "+k.ToString());
            }
            catch(Exception ex2)
            {
                System.Threading.Thread.Sleep(20);
                ActiveWindowTextManager.SetText(s);
                Logger.RegisterMessage(this, new Exception("Key !" + s + "!\r\n" + ex2.Message));
            }
        }

        private void SetTextToActiveControlKeyboard(string text)
        {
            ActiveWindowTextManager.SetText(text);
        }

        private void HookManager_KeyPress(object sender, KeyPressEventArgs e)
        {
            if(_scanKeyboard!=null) _scanKeyboard.Stop();
            e.Handled = true;
            
            _received += FilteredSymbol(e.KeyChar);

            if (_scanKeyboard != null) _scanKeyboard.Start();
        }

        private void HookManager_KeyDown(object sender, KeyEventArgs e)
        {
            string t = e.KeyCode.ToString();
            switch (e.KeyCode)
            {
                case Keys.KeyCode:
                case Keys.Modifiers:
                case Keys.None:
                case Keys.LButton:
                case Keys.RButton:
                case Keys.Cancel:
                case Keys.MButton:
                case Keys.XButton1:
                case Keys.XButton2:
                case Keys.Shift:
                case Keys.Control:
                case Keys.Alt:
                case Keys.LineFeed:
                case Keys.Clear:
                case Keys.ShiftKey:
                case Keys.Menu:
                case Keys.Pause:
                case Keys.Capital:
                case Keys.KanaMode:
                case Keys.JunjaMode:
                case Keys.FinalMode:
                case Keys.HanjaMode:
                case Keys.IMEConvert:
                case Keys.IMENonconvert:
                case Keys.IMEAccept:
                case Keys.IMEModeChange:
                case Keys.Prior:
                case Keys.Next:
                case Keys.End:
                case Keys.Home:
                case Keys.Left:
                case Keys.Up:
                case Keys.Right:
                case Keys.Down:
                case Keys.Select:
                case Keys.Print:
                case Keys.Execute:
                case Keys.Snapshot:
                case Keys.Insert:
                case Keys.Delete:
                case Keys.Help:
                case Keys.LWin:
                case Keys.RWin:
                case Keys.Apps:
                case Keys.Sleep:
                case Keys.F1:
                case Keys.F2:
                case Keys.F3:
                case Keys.F4:
                case Keys.F5:
                case Keys.F6:
                case Keys.F7:
                case Keys.F8:
                case Keys.F9:
                case Keys.F10:
                case Keys.F11:
                case Keys.F12:
                case Keys.F13:
                case Keys.F14:
                case Keys.F15:
                case Keys.F16:
                case Keys.F17:
                case Keys.F18:
                case Keys.F19:
                case Keys.F20:
                case Keys.F21:
                case Keys.F22:
                case Keys.F23:
                case Keys.F24:
                case Keys.NumLock:
                case Keys.Scroll:
                case Keys.LShiftKey:
                case Keys.RShiftKey:
                case Keys.LControlKey:
                case Keys.RControlKey:
                case Keys.RMenu:
                case Keys.BrowserBack:
                case Keys.BrowserForward:
                case Keys.BrowserRefresh:
                case Keys.BrowserStop:
                case Keys.BrowserSearch:
                case Keys.BrowserFavorites:
                case Keys.BrowserHome:
                case Keys.VolumeMute:
                case Keys.VolumeDown:
                case Keys.VolumeUp:
                case Keys.MediaNextTrack:
                case Keys.MediaPreviousTrack:
                case Keys.MediaStop:
                case Keys.MediaPlayPause:
                case Keys.LaunchMail:
                case Keys.SelectMedia:
                case Keys.LaunchApplication1:
                case Keys.LaunchApplication2:
                case Keys.ProcessKey:
                case Keys.Packet:
                case Keys.Attn:
                case Keys.Crsel:
                case Keys.Exsel:
                case Keys.EraseEof:
                case Keys.Play:
                case Keys.Zoom:
                case Keys.NoName:
                case Keys.Pa1:
                case Keys.OemClear:
                    return;
                case Keys.NumPad0:
                case Keys.NumPad1:
                case Keys.NumPad2:
                case Keys.NumPad3:
                case Keys.NumPad4:
                case Keys.NumPad5:
                case Keys.NumPad6:
                case Keys.NumPad7:
                case Keys.NumPad8:
                case Keys.NumPad9:
                case Keys.LMenu:
                    {
                        e.SuppressKeyPress = true;
                        if (Interface == Interfaces.USB)
                            _received += e.KeyCode.ToString();
                        else
                            recentKeys.Add((Byte)e.KeyCode);
                        return;
                    }
                default:
                    {
                        e.SuppressKeyPress = true;
                        recentKeys.Add((Byte)e.KeyCode);
                        return;
                    }
            }
        }

        private void StartHook()
        {
            HookManager.KeyPress += HookManager_KeyPress;
            HookManager.KeyDown += HookManager_KeyDown;
        }

        private void StopHook()
        {
            HookManager.KeyPress -= HookManager_KeyPress;
            HookManager.KeyDown -= HookManager_KeyDown;
        }

    }
}
