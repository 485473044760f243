using System.Windows.Forms;
using FileTransferDll;

namespace ClientExam
{
   // delegate for command response
   public delegate void ServerCommandResponseDelegate (string szResponse);

   // delegate for status notification event handler
   public delegate void StatusUpdateEventHandler (object sender, StatusUpdateEventArgs e);

   // delegate for EventMessageBox text and return value from window
   public delegate string delMessageToSend (object sender, ClientShell.ClientMessageEventArgs e);
}
