/*
 * Small helpers the windows share: showing library messages in a message box, asking for a text
 * file to save to, and a column header style that explains the column on mouseover.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using Microsoft.Win32;

namespace ThermoFAST.Utility
{
    /// <summary>
    /// Helpers shared by the windows.
    /// </summary>
    public static class Misc
    {
        /// <summary>
        /// Shows a message in a plain message box with no owner, with the icon of its type and its
        /// buttons, and returns the answer. A message's type and buttons carry the values of
        /// MessageBoxImage and MessageBoxButton.
        /// </summary>
        public static MessageBoxResult ProcessMessage(Message.Message message)
        {
            return MessageBox.Show(message.Body, "ThermoFAST: " + message.Title,
                (MessageBoxButton)message.Buttons, (MessageBoxImage)message.Type);
        }

        /// <summary>
        /// Shows the queued messages one after another, oldest first, and leaves the queue empty.
        /// </summary>
        public static void ProcessMessages(Queue<Message.Message> messages)
        {
            while (messages.Count > 0)
                ProcessMessage(messages.Dequeue());
        }

        /// <summary>
        /// Asks for a text file to save to, starting at the suggested path; null when cancelled.
        /// </summary>
        public static string GetTextFileName(string suggestedPath, Window owner)
        {
            var dialog = new SaveFileDialog
            {
                Filter = "Text files (*.txt)|*.txt|All files (*.*)|*.*",
                DefaultExt = ".txt",
                InitialDirectory = System.IO.Path.GetDirectoryName(suggestedPath),
                FileName = System.IO.Path.GetFileName(suggestedPath)
            };
            return dialog.ShowDialog(owner) == true ? dialog.FileName : null;
        }

        /// <summary>
        /// A column header style whose tool tip gives the description of the column.
        /// </summary>
        public static Style GetMouseoverHeaderStyle(string description)
        {
            var style = new Style(typeof(DataGridColumnHeader));
            style.Setters.Add(new Setter(ToolTipService.ToolTipProperty, description));
            return style;
        }
    }
}
