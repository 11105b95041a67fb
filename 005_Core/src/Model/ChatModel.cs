/*
 * Keeps the current chat name, read from ConfigModel's Chatname, and forwards each outgoing
 * message to the BrabevexModel, first assigning any changed name to ChatName and the config's
 * Chatname.
 */
using System;
using System.Collections.Generic;

namespace Core.Model
{
	public class ChatModel
	{
		public string ChatName = "";

		public List<ChatMessageArgs> Messages = new List<ChatMessageArgs>();

		private BrabevexModel _brabevexModel;
		private ConfigModel _configTool = new ConfigModel();

		public ChatModel(BrabevexModel tModel)
		{
			ChatName = _configTool.Chatname;
			_brabevexModel = tModel;
		}

		public void SendMessage(string chatName, string message)
		{
			// CompareTo here compares culture-sensitively, not ordinally.
			if (chatName.CompareTo(ChatName) != 0)
			{
				ChatName = chatName;
				_configTool.Chatname = chatName;
			}
			_brabevexModel.SendChatMessage(chatName, message);
		}
	}
}
