/*
 * Event payload for a chat message and its sender, with a Style name chosen by whether the message
 * counts as highlighted.
 */
using System;

namespace Core.Model
{
    public class ChatMessageArgs : System.EventArgs
    {
        public String Message { get; set; }

        public String Username { get; set; }

        public ChatMessageArgs(String username, String message)
        {
            Message = message;
            Username = username;
        }

        public Boolean Highlight
        {
            get
            {
                // Trailing whitespace is trimmed first, so "Stop! " counts as highlighted while
                // "Stop!?" does not.
                return Message.TrimEnd().EndsWith("!");
            }
        }

        public String Style
        {
            get
            {
                if (Highlight)
                {
                    return "chatMessageHighlighted";
                }
                else
                {
                    return "chatMessage";
                }
            }
        }
    }
}
