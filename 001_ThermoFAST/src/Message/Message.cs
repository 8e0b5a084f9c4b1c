/*
 * The bases of every message the library hands to its callers: a body and a title, with Warning
 * and Error marking how serious the message is.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// A message for the user: its text and the title of the box that shows it.
    /// </summary>
    public class Message
    {
        /// <summary>The text of the message.</summary>
        public string Body { get; }

        /// <summary>The title of the message box.</summary>
        public string Title { get; }

        public Message(string body, string title)
        {
            Body = body;
            Title = title;
        }
    }

    /// <summary>
    /// A message that warns: the job went on, or kept what it had.
    /// </summary>
    public class Warning : Message
    {
        public Warning(string body, string title) : base(body, title)
        {
        }
    }

    /// <summary>
    /// A message that reports a failure.
    /// </summary>
    public class Error : Message
    {
        public Error(string body, string title) : base(body, title)
        {
        }
    }
}
