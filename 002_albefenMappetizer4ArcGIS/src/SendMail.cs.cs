/*
 * Builds a mailto URI and hands it to the shell so the registered mail handler opens a new
 * message.
 */
using System;
using System.Diagnostics;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic;
namespace albefen.Mappetizer4ArcGIS
{
	// 
	//  SendMail
	//  
	//  Opens the default mail program with recipient and subject
	public class SendMail
	{
		
		public SendMail()
		{
		}
		
		public static void Send(string strTo, string strSubject)
		{
			try
			{
				Process process = new Process();
				process.StartInfo.UseShellExecute = true;
				// Only the subject is escaped, so "Hi there" becomes subject=Hi%20there, and null
				// gives an empty subject.
				process.StartInfo.FileName = "mailto:" + strTo + "?subject=" + (strSubject == null ? "" : Uri.EscapeDataString(strSubject));
				process.Start();
			}
			catch(Exception ___Exception)
			{
				// Any failure to start is silently discarded.
				ProjectData.SetProjectError(___Exception);
				Exception exc = ___Exception;
				ProjectData.ClearProjectError();
			}
		}
	}
}
