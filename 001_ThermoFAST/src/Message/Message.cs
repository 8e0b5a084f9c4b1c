/*
 * The bases of every message the library hands to its callers: a body, a title, the kind of
 * message and the buttons it is answered with. Warning, Error and Question mark the kind. The
 * kinds and buttons carry the numbers of the message box icons and buttons of the desktop
 * program, so a window shows a message by casting them.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// The kind of a message; the values are those of the desktop message box icons.
    /// </summary>
    public enum MessageType
    {
        None = 0,
        Stop = 16,
        Question = 32,
        Warning = 48,
        Information = 64
    }

    /// <summary>
    /// The buttons a message is answered with; the values are those of the desktop message box.
    /// </summary>
    public enum MessageButtons
    {
        OK = 0,
        OKCancel = 1,
        YesNoCancel = 3,
        YesNo = 4
    }

    /// <summary>
    /// A message for the user: its text and the title of the box that shows it.
    /// </summary>
    public class Message
    {
        /// <summary>The text of the message.</summary>
        public string Body { get; }

        /// <summary>The title of the message box.</summary>
        public string Title { get; }

        /// <summary>The kind of message, which decides its icon.</summary>
        public MessageType Type { get; }

        /// <summary>The buttons the user answers with.</summary>
        public MessageButtons Buttons { get; }

        public Message(string body, string title, MessageType type = MessageType.Information, MessageButtons buttons = MessageButtons.OK)
        {
            Body = body;
            Title = title;
            Type = type;
            Buttons = buttons;
        }
    }

    /// <summary>
    /// A message that warns: the job went on, or kept what it had.
    /// </summary>
    public class Warning : Message
    {
        public Warning(string body, string title) : base(body, title, MessageType.Warning)
        {
        }
    }

    /// <summary>
    /// A message that reports a failure.
    /// </summary>
    public class Error : Message
    {
        public Error(string body, string title) : base(body, title, MessageType.Stop)
        {
        }
    }

    /// <summary>
    /// A message that asks before the job goes on, answered Yes or No (or Cancel).
    /// </summary>
    public class Question : Message
    {
        public Question(string body, string title, MessageButtons buttons = MessageButtons.YesNo) : base(body, title, MessageType.Question, buttons)
        {
        }
    }
}
