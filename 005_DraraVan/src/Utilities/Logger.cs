/*
 * Appends XML-tagged lines to one log file shared by the whole process. The static constructor
 * builds the path once, creating each missing folder under the user's local application-data
 * folder, and deletes the file if it was created more than seven days earlier. Each public method
 * then opens the file for append, writes one element on one line and closes it, all under one
 * shared lock, so lines from different threads do not interleave. Free text in messages and XML is
 * stored as Base64 of its UTF-16 bytes, while errors, exception messages and URIs go in as raw
 * text.
 */
using System;
using System.IO;
using System.Diagnostics;
using static System.Environment;
using System.Windows.Forms;
using System.Xml;

namespace DraraVan.Utilities
{
  public class Logger
  {
    private static string sFilenameLogger = "doDraraVan.log";
    private static string sFilename = null;
    /// <summary>
    /// Every writer takes this lock, so only one thread at a time opens and appends to the file.
    /// </summary>
    private static object _syncLock = new object();
    // the system's own separator, so that the folders are made on every system
    private static readonly string sSeparator = Path.DirectorySeparatorChar.ToString();

    /// <summary>
    /// Builds the path one folder level at a time, creating each level before the next is appended,
    /// so the whole chain exists by the time the file name is added.
    /// </summary>
    private static void ensureFilename()
    {
      sFilename = Environment.GetFolderPath(SpecialFolder.LocalApplicationData);
      if (!sFilename.EndsWith(sSeparator))
        sFilename += sSeparator;
      sFilename += @"Elnerex" + sSeparator;
      if (!Directory.Exists(sFilename))
        Directory.CreateDirectory(sFilename);
      sFilename += @"DalnoRix" + sSeparator;
      if (!Directory.Exists(sFilename))
        Directory.CreateDirectory(sFilename);
      sFilename += @"18" + sSeparator;
      if (!Directory.Exists(sFilename))
        Directory.CreateDirectory(sFilename);
      sFilename += @"DalnoRix Explorer for SharePoint" + sSeparator;
      if (!Directory.Exists(sFilename))
        Directory.CreateDirectory(sFilename);
      sFilename += @"logs" + sSeparator;
      if (!Directory.Exists(sFilename))
        Directory.CreateDirectory(sFilename);
      sFilename += @"DraraVan.log";
    } // ensureFilename

    static Logger()
    {
      ensureFilename();
      if (File.Exists(sFilename))
      {
        lock (_syncLock)
        {
          DateTime dt = File.GetCreationTime(sFilename);
          // Days counts whole days, so a file created 7 days and 23 hours ago has Days of 7 and is
          // kept; deletion starts at 8 full days, and the next append then starts a new file.
          if ((System.DateTime.Now - dt).Days > 7) // Delete if older than one week
          {
            File.Delete(sFilename);
          }
          
        }
      }
    }

    /// <summary>
    /// Returns only the fifth line (index 4) of the current trace, a frame a few calls above this
    /// method, or an empty string when the trace has fewer than five lines.
    /// </summary>
    private static string getRelevantStackTrace()
    {
      string[] localTrace = Environment.StackTrace.Split('\n');
      if (localTrace.Length > 4)
        return localTrace[4];
      return "";
    }

    public static void EnteringMethod()
    {
      // Writes only when a path has been set; the stream is opened and disposed for each line, so
      // nothing stays open between calls.
      if (sFilename != null)
      {
        lock (_syncLock)
        {
          string xmlEntering = "<EnteringMethod>" + getRelevantStackTrace() + "</EnteringMethod>";
          using (TextWriter tw = File.AppendText(Logger.sFilename))
            tw.WriteLine(xmlEntering);
        }
      }
    }
    public static void ExitingMethod()
    {
      if (sFilename != null)
      {
        lock (_syncLock)
        {
          string xmlExiting = "<ExitingMethod>" + getRelevantStackTrace() + "</ExitingMethod>";
          using (TextWriter tw = File.AppendText(Logger.sFilename))
            tw.WriteLine(xmlExiting);
        }
      }
    }
    /// <summary>
    /// Returns result unchanged, so a caller can log and return in one statement, for example
    /// return Logger.ExitingMethod(ok);.
    /// </summary>
    public static bool ExitingMethod(bool result)
    {
      if (sFilename != null)
      {
        lock (_syncLock)
        {
          string xmlExiting = "<ExitingMethod>" + getRelevantStackTrace() + "</ExitingMethod>";
          using (TextWriter tw = File.AppendText(Logger.sFilename))
            tw.WriteLine(xmlExiting);
        }
      }
      return result;
    }
    public static bool ExitingMethod(bool result, String message)
    {
      // The message and the exit tag each take the lock separately, so another thread's line can
      // fall between them.
      LogMessage(message);
      if (sFilename != null)
      {
        lock (_syncLock)
        {
          string xmlExiting = "<ExitingMethod>" + getRelevantStackTrace() + "</ExitingMethod>";
          using (TextWriter tw = File.AppendText(Logger.sFilename))
            tw.WriteLine(xmlExiting);
        }
      }
      return result;
    }

    public static void LogMessage(string message)
    {
      if (sFilename != null)
      {
        lock (_syncLock)
        {
          // Base64 of the UTF-16 bytes limits the CDATA content to letters, digits, '+', '/' and
          // '='; "A" becomes the bytes 0x41 0x00, written as "QQA=". A null message throws from
          // GetBytes.
          string xmlMessage = @"<Message><![CDATA[" + Convert.ToBase64String(System.Text.Encoding.Unicode.GetBytes(message)) + @"]]></Message>";
          using (TextWriter tw = File.AppendText(Logger.sFilename))
            tw.WriteLine(xmlMessage);
        }
      }
    }

    public static void LogMessage(Uri uri, string message)
    {
      if (sFilename != null)
      {
        lock (_syncLock)
        {
          // The URI text is written unencoded; only the message is Base64.
          string xmlMessage = @"<Message><Uri>" + uri.ToString() + "</Uri><![CDATA[" + Convert.ToBase64String(System.Text.Encoding.Unicode.GetBytes(message)) + @"]]></Message>";
          using (TextWriter tw = File.AppendText(Logger.sFilename))
            tw.WriteLine(xmlMessage);
        }
      }
    }

    public static void LogXml(XmlNode xmlNode)
    {
      if (sFilename != null)
      {
        lock (_syncLock)
        {
          string xmlMessage = @"<XmlNode><![CDATA[" + Convert.ToBase64String(System.Text.Encoding.Unicode.GetBytes(xmlNode.InnerXml)) + @"]]></XmlNode>";
          using (TextWriter tw = File.AppendText(Logger.sFilename))
            tw.WriteLine(xmlMessage);
        }
      }
    }
    
    public static void LogError(string message)
    {
      if (sFilename != null)
      {
        lock (_syncLock)
        {
          // Message and exception text are written as they are, without the Base64 encoding that
          // LogMessage and LogXml apply.
          string xmlMessage = @"<ERROR>" + message + "</ERROR>";
          using (TextWriter tw = File.AppendText(Logger.sFilename))
            tw.WriteLine(xmlMessage);
        }
      }
    }
    public static void LogException(System.Exception sysex)
    {
      if (sFilename != null)
      {
        lock (_syncLock)
        {
          string xmlMessage = @"<EXCEPTION>" + sysex.Message + "</EXCEPTION>";
          using (TextWriter tw = File.AppendText(Logger.sFilename))
            tw.WriteLine(xmlMessage);
        }
      }
    }
    public static void LogException(Uri uri, System.Exception sysex)
    {
      if (sFilename != null)
      {
        lock (_syncLock)
        {
          string xmlMessage = @"<EXCEPTION><Uri>" + uri.ToString() + "</Uri>" + sysex.Message + "</EXCEPTION>";
          using (TextWriter tw = File.AppendText(Logger.sFilename))
            tw.WriteLine(xmlMessage);
        }
      }
    }
  }
}
