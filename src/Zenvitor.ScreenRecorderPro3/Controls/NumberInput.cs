/*
 * Keeps a text box's content to a whole number between Minimum and Maximum by checking each change
 * before it lands. Typed text and Backspace deletions are both turned into the text that would
 * result and passed through CheckInput. A change that fails is blocked, and CheckInput may itself
 * overwrite Text with 0 or the nearer bound. Keys other than digits, Tab, Backspace and the minus
 * keys are swallowed.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.Controls
{
    class NumberInput : TextBox
    {
        public static readonly DependencyProperty MinimumProperty = DependencyProperty.Register("Minimum", typeof(int), typeof(NumberInput), new PropertyMetadata(0));
        public int Minimum
        {
            get { return (int)GetValue(MinimumProperty); }
            set { SetValue(MinimumProperty, value); }
        }

        public static readonly DependencyProperty MaximumProperty = DependencyProperty.Register("Maximum", typeof(int), typeof(NumberInput), new PropertyMetadata(100));
        public int Maximum
        {
            get { return (int)GetValue(MaximumProperty); }
            set { SetValue(MaximumProperty, value); }
        }
       

        protected override void OnPreviewTextInput(TextCompositionEventArgs e)
        {
            // Splices the typed text over the current selection, e.g. Text "45" with the caret at
            // 1, nothing selected and "7" typed gives "475".
            var newInput=Text.Substring(0,SelectionStart)+e.Text+Text.Substring(SelectionStart+SelectionLength);
            var result=CheckInput(newInput);
            e.Handled = !result;
        }

        private bool CheckInput(string input)
        {
            // Returns true only for text that parses and lies in range. An empty candidate resets
            // Text to "0", and an out-of-range one resets Text to the bound it crossed, e.g. with
            // Maximum 100, "475" sets Text to "100". Text that int.TryParse can't read, such as a
            // lone "-", is refused and Text is left as is.
            if (string.IsNullOrEmpty(input))
            {
                Text = "0";
                return false; 
            }
            int value; 
            if (int.TryParse(input, out value))
            {
                if (value<Minimum)
                {
                    Text = Minimum.ToString();
                    return false;  
                }
                if (value>Maximum)
                {
                    Text = Maximum.ToString();
                    return false;  
                }
                return true;
            }
            return false;
        }
        protected override void OnPreviewKeyDown(KeyEventArgs e)
        {
            if ((e.Key >= Key.NumPad0 && e.Key <= Key.NumPad9) || (e.Key >= Key.D0 && e.Key <= Key.D9)||e.Key==Key.Tab|| e.Key==Key.Back|| e.Key == Key.Subtract || e.Key == Key.OemMinus)
            {
                if (e.Key==Key.Back)
                {
                    
                    // Works out the text Backspace would leave: the selection is cut if there is
                    // one, otherwise the character before the caret. At the start with nothing
                    // selected the text is unchanged.
                    var start = SelectionStart;
                    var count = SelectionLength;
                    var new_input=Text;
                    var result = new_input;
                    if (count > 0)
                        result=new_input.Remove(start, count);
                    else if(start>0)
                        result = new_input.Remove(start-1, 1);

                    if (!CheckInput(result))
                        e.Handled = true;  
                } 

            }
            else
            {
                e.Handled = true; 
            }
        }
        
      
    }
}
