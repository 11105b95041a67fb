/*
 * Adapts a ChatModel for a chat view. The constructor copies the model's messages and chat name
 * into bindable properties and builds the send command. The command hands the typed text to the
 * model and clears the input. New messages reach the collection only through ReceiveMessage.
 */
using System.Collections.ObjectModel;
using System.Windows;
using Core.Model;

namespace Interface.ViewModel
{
  public class ChatVM : ViewModelBase
  {
    public static readonly DependencyProperty SendChatMessageCommandProperty = DependencyProperty.Register("SendChatMessageCommand", typeof(MvvmCommand), typeof(ChatVM));

    public static readonly DependencyProperty CurrentMessageProperty = DependencyProperty.Register("CurrentMessage", typeof(string), typeof(ChatVM), new PropertyMetadata(string.Empty, new PropertyChangedCallback((s, e) => 
    {

    })));

    public static readonly DependencyProperty MessagesProperty = DependencyProperty.Register("Messages", typeof(ObservableCollection<ChatMessageArgs>), typeof(ChatVM), new PropertyMetadata(null, new PropertyChangedCallback((s, e) => 
    {

    })));

    public static readonly DependencyProperty ChatNameProperty = DependencyProperty.Register("ChatName", typeof(string), typeof(ChatVM), new PropertyMetadata(""));

    public MvvmCommand SendChatMessageCommand
    {
      get { return (MvvmCommand)this.GetValue(SendChatMessageCommandProperty); }

      set { this.SetValue(SendChatMessageCommandProperty, value); }

    }

    public string CurrentMessage
    {
      get { return (string)this.GetValue(CurrentMessageProperty); }

      set { this.SetValue(CurrentMessageProperty, value); }

    }

    public ObservableCollection<ChatMessageArgs> Messages
    {
      get { return (ObservableCollection<ChatMessageArgs>)this.GetValue(MessagesProperty); }

      set { this.SetValue(MessagesProperty, value); }

    }

    public string ChatName
    {
      get { return (string)this.GetValue(ChatNameProperty); }

      set { this.SetValue(ChatNameProperty, value); }

    }


    ChatModel _model;

    public ChatVM()
    {
    }

    public ChatVM(ChatModel model)
    {
      this._model = model;
      // Copies the model's current messages into a new collection, so anything added to the model
      // later must come through ReceiveMessage to appear here.
      Messages = new ObservableCollection<ChatMessageArgs>(model.Messages);
      ChatName = model.ChatName;
      SetupCommands();
    }
    void SetupCommands()
    {
      SendChatMessageCommand = new MvvmCommand((parameter) => 
      {
        // Empty input is ignored. Typing "hi" passes "hi" to the model under the current ChatName,
        // then resets the box to empty. The sent text is not added to Messages here, and the
        // second argument to the command is null.
        if(CurrentMessage.Length > 0)
        {
          _model.SendMessage(ChatName, CurrentMessage);
          CurrentMessage = "";
        }
      }, null);
    }
    /// <summary>
    /// Appends to the bound collection, so the view picks up the new message through the
    /// collection's change notification.
    /// </summary>
    public void ReceiveMessage(ChatMessageArgs chatMessage)
    {
      this.Messages.Add(chatMessage);
    }
  }
}
