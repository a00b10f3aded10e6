using System;
using System.IO;
using System.Threading;
using System.Xml;

namespace MMSharePointConnector
{
	/// <summary>
	/// Writes the messages of a nested activity reporter to a sequence of XML log files.
	/// </summary>
	public class XmlActivityReporter
	{
		/// <summary>
		/// A static mutex serialises saves across every reporter instance in the process, not just
		/// this one.
		/// </summary>
		private static Mutex __mutex = new Mutex();

		#region "constants"
		private const String xmlElementNameDocEl = "SharePointConnectorMessages" ;
		private const String xmlElementNameMsg = "Message"; 

		private const String xmlAttrNameCreated = "Created" ;
		private const String xmlAttrNameKey = "Key" ;
		private const String xmlAttrNameStart = "Start" ;
		private const String xmlAttrNameEnd = "End" ;
		private const String xmlAttrNameDuration = "Duration" ;
		private const String xmlAttrNameStatus = "Status" ;
		

		private const String xmlFileExtension = ".xml";

		#endregion


		#region "private variables"

		NestedActivityReporter _nestedReporter = null;
		XmlDocument _doc = null;
		String _filePath = "";
		int _maxLogFilesToCreate = 5 ;
		bool _saveOnEveryUpdate = false;
		String _currentLogPath = "";

		#endregion


		public XmlActivityReporter(NestedActivityReporter nestedReporter, String filePath)
		{
			_filePath = filePath;
			// Only the bare path is deleted; the rotated ".xml" files from earlier runs are kept.
			if(System.IO.File.Exists(this._filePath))
			{
				System.IO.File.Delete(this._filePath);
			}
			_nestedReporter = nestedReporter;
			_nestedReporter.MessageAdded += new NestedActivityReporter.MessageAddedHandler(nestedActivityReporter_MessageAdded);
			_nestedReporter.MessageRemoved += new NestedActivityReporter.MessageRemovedHandler(nestedActivityReporter_MessageRemoved);
			_nestedReporter.MessageUpdated += new NestedActivityReporter.MessageUpdatedHandler(nestedActivityReporter_MessageUpdated);
		}

		/// <summary>
		/// Reset the xml document that will be written.
		/// </summary>
		public void Reset()
		{
			this._doc = new XmlDocument();
			this._currentLogPath = "";
		}

		/// <summary>
		/// Try and write the Xml document.
		/// </summary>
		/// <returns>Whether the file could be written.</returns>
		public bool Save()
		{
			if(Utils.IsBlank(this._currentLogPath))
			{
				this._currentLogPath = getFilePath();
			}
			return this.Save( this._currentLogPath ) ;
		}

		/// <summary>
		/// Try and write the Xml document.
		/// </summary>
		/// <param name="path">The path to save the file.</param>
		/// <returns>Whether the file could be written.</returns>
		public bool Save(String path)
		{
			__mutex.WaitOne() ;
			bool saved = true ;
			try
			{
				if(this._doc != null)
				{
					if(System.IO.File.Exists(path))
					{
						System.IO.File.Delete(path);
					}
					this._doc.Save(path);
				}
			}
			catch
			{
				saved = false ;
			}
			finally
			{
				__mutex.ReleaseMutex() ;
			}
			return saved ;
		}


		#region "Public Properties"

		/// <summary>
		/// Get whether the XML document will save on each update.
		/// </summary>
		public bool SaveOnEveryUpdate
		{
			get
			{
				return _saveOnEveryUpdate;
			}
			set
			{
				_saveOnEveryUpdate = value;
			}
		}
		
		/// <summary>
		/// Set/Get an integer indicating the number of log files to create in a sequence before overwriting the oldest one.
		/// </summary>
		public int MaxLogFilesToCreate
		{
			get 
			{
				return _maxLogFilesToCreate ;
			}
			set 
			{
				// Values are capped at 500; zero or negative values are kept as they are and make
				// the base file the only name that is ever tried.
				if(value > 500)
				{
					_maxLogFilesToCreate = 500;
					return ;
				}
				_maxLogFilesToCreate = value;
			}
		}

		/// <summary>
		/// Get the XmlDocument to manipulate.
		/// </summary>
		public XmlDocument XmlDocument
		{
			get
			{
				return this._doc ;
			}
		}


		#endregion

		#region "Helper Methods"

		/// <summary>
		/// Get the path of the file to save.
		/// </summary>
		/// <returns>The path of the file to save.</returns>
		private String getFilePath()
		{
			// When every rotation slot is taken, the file with the oldest write time is removed
			// and the search runs again; the base path with no extension is only used if that
			// still yields nothing.
			String pathToLog = generateUniqueFileName();
			if(Utils.IsBlank(pathToLog))
			{
				deleteOldestLogFile() ;
				pathToLog = this.generateUniqueFileName() ;
				if(Utils.IsBlank(pathToLog))
				{
					pathToLog = _filePath ; // completely overwrite that file
				}
			}
			return pathToLog ;
		}

		/// <summary>
		/// Indicates whether to add a counter to the name of a file if the same file name exists already and to look for a unique name if multiple names exist.
		/// </summary>
		/// <returns></returns>
		private String generateUniqueFileName()
		{
			// Names run base.xml, base_1.xml up to base_N.xml, where N is MaxLogFilesToCreate, so
			// at most N + 1 files exist.
			String logPath = _filePath + xmlFileExtension ;
			int counter = 0;

			// The first gap in the sequence is chosen, so a missing base_2.xml is reused before
			// later numbers.
			while(System.IO.File.Exists(logPath) && counter < _maxLogFilesToCreate)
			{
				counter++;
				logPath = this._filePath + "_" + counter.ToString() + xmlFileExtension ;
			}

			if(System.IO.File.Exists(logPath))
			{
				logPath = "" ;
			}

			return logPath ;
		}

		/// <summary>
		/// Deletes this oldest file in a sequence of log files.
		/// </summary>
		private void deleteOldestLogFile()
		{
            try
            {
                String basePath = _filePath + xmlFileExtension;
                String pathOfOldest = "";
                // Starting from the current time means only files last written before now are
                // candidates.
                DateTime dtOldest = DateTime.Now;
                int counter = 0;
                // The scan stops at the first missing file, so files after a gap are never
                // considered for deletion.
                while (File.Exists(basePath) && counter < _maxLogFilesToCreate)
                {
                    DateTime dtMod = File.GetLastWriteTime(basePath);
                    if (dtMod < dtOldest)
                    {
                        dtOldest = dtMod;
                        pathOfOldest = basePath;
                    }
                    counter++;
                    basePath = this._filePath + "_" + counter.ToString() + xmlFileExtension;
                }
                if (!Utils.IsBlank(pathOfOldest))
                {
                    File.Delete(pathOfOldest);
                }
            } catch (Exception ex)
            {
                Logging.LogException(ex, "Unable to clean up log files.");
            }
		}

		#endregion

		#region "Public Events"

		/// <summary>
		/// When a message is added, append it to the Xml document.
		/// </summary>
		/// <param name="parentKey"></param>
		/// <param name="key"></param>
		/// <param name="message"></param>
		/// <param name="messageType"></param>
		/// <param name="timeStamp"></param>
		/// <param name="startTimed"></param>
		private void nestedActivityReporter_MessageAdded(String parentKey, String key, String message, ReporterMessageType messageType, 
														DateTime timeStamp, bool startTimed)
		{
			// Commands report from the thread pool too: one message at a time, under the lock Save takes.
			__mutex.WaitOne();
			try { this.AddMessage(parentKey, key, message, messageType, timeStamp); }
			finally { __mutex.ReleaseMutex(); }
		}

		/// <summary>
		/// When a message is updated, append that message as well..
		/// </summary>
		/// <param name="parentKey"></param>
		/// <param name="key"></param>
		/// <param name="message"></param>
		/// <param name="messageType"></param>
		/// <param name="start"></param>
		/// <param name="end"></param>
		/// <param name="duration"></param>
		/// <param name="append"></param>
		private void nestedActivityReporter_MessageUpdated(String parentKey, String key, String message, ReporterMessageType messageType, 
															DateTime start, DateTime end, TimeSpan duration, bool append)
		{
			__mutex.WaitOne();
			try { this.UpdateMessage( parentKey, key, message, messageType, start, end, duration ); }
			finally { __mutex.ReleaseMutex(); }
		}

		/// <summary>
		/// Remove the message from the log
		/// </summary>
		/// <param name="key"></param>
		private void nestedActivityReporter_MessageRemoved(String key)
		{
			this.RemoveMessage("", key) ;
		}

		#endregion

		#region "Xml Document Helper Methods"

		/// <summary>
		/// Update the message in the Xml Document.
		/// </summary>
		/// <param name="parentPath"></param>
		/// <param name="key"></param>
		/// <param name="message"></param>
		/// <param name="messageType"></param>
		/// <param name="start"></param>
		/// <param name="end"></param>
		/// <param name="duration"></param>
		private void UpdateMessage(String parentPath, String key, String message, ReporterMessageType messageType, 
																					DateTime start, DateTime end, TimeSpan duration)
		{
			// Assumes a message has already been added; if _doc is still null this throws.
			XmlNode rootNode = this._doc.DocumentElement ;
			// The lookup creates any missing path elements, so updating an unknown key adds an
			// empty Message element before setting its attributes.
			XmlNode possiblyUpdatedNode = this.findNode(NestedActivityReporter.AppendKey(parentPath, key), rootNode) ;

			if(possiblyUpdatedNode != null)
			{
				XmlElement possiblyUpdatedElement = possiblyUpdatedNode as XmlElement ;

				if(possiblyUpdatedNode.HasChildNodes)
				{
					foreach(XmlNode cNode in possiblyUpdatedNode.ChildNodes)
					{
						// Only the first text child is replaced, so nested child messages below it
						// stay as they are.
						if(cNode.Name == "#text")
						{
							cNode.Value = message ;
							break;
						}
					}
				}
				
				possiblyUpdatedElement.SetAttribute(XmlActivityReporter.xmlAttrNameStart, start.ToString());
				possiblyUpdatedElement.SetAttribute(XmlActivityReporter.xmlAttrNameEnd, end.ToString());
				possiblyUpdatedElement.SetAttribute(XmlActivityReporter.xmlAttrNameDuration, duration.ToString());
				possiblyUpdatedElement.SetAttribute(XmlActivityReporter.xmlAttrNameStatus, messageType.ToString());
			}

			if(this._saveOnEveryUpdate)
			{
				this.Save();
			}
		}

		/// <summary>
		/// Adds a message to the XmlDocument.
		/// </summary>
		/// <param name="parentPath"></param>
		/// <param name="key"></param>
		/// <param name="message"></param>
		/// <param name="messageType"></param>
		/// <param name="start"></param>
		private void AddMessage(String parentPath, String key, String message, ReporterMessageType messageType, 
													DateTime start)
		{
			if(this._doc == null)
			{
				this._doc = new XmlDocument();
			}
			XmlNode insertionNode = null ;
			// The declaration and root element are created together on the first message, which
			// keeps the document with a single root.
			if(this._doc.DocumentElement == null)
			{
				XmlNode xmlDeclaration = this._doc.CreateNode(XmlNodeType.XmlDeclaration,"","");		//Add XML declaration
				this._doc.AppendChild(xmlDeclaration);

				XmlElement rootNode = this._doc.CreateElement(XmlActivityReporter.xmlElementNameDocEl);	//Create and add XML document element
				rootNode.SetAttribute(XmlActivityReporter.xmlAttrNameCreated, DateTime.Now.ToShortDateString() + " " + DateTime.Now.ToLongTimeString());
				this._doc.AppendChild(rootNode);
			}

			insertionNode = this._doc.DocumentElement ;
			// Missing parent elements along the path are created, so a child message can arrive
			// before its parents.
			insertionNode = this.findNode(parentPath, insertionNode);

			if(insertionNode != null)
			{
				XmlElement newMsgElement = this._doc.CreateElement(XmlActivityReporter.xmlElementNameMsg);
				newMsgElement.SetAttribute(XmlActivityReporter.xmlAttrNameKey, key);
				newMsgElement.SetAttribute(XmlActivityReporter.xmlAttrNameStart, start.ToString() );
				newMsgElement.SetAttribute(XmlActivityReporter.xmlAttrNameStatus, messageType.ToString() );
				newMsgElement.InnerText = message ;

				insertionNode.AppendChild( newMsgElement ) ;
			}

			if(this._saveOnEveryUpdate)
			{
				this.Save();
			}

		}

		/// <summary>
		/// Removes a message from the document.
		/// </summary>
		/// <param name="parentPath"></param>
		/// <param name="key"></param>
		private void RemoveMessage(String parentPath, String key)
		{
		}

		/// <summary>
		/// Find the node represented by the period-delimited text given the node's path.
		/// </summary>
		/// <param name="parentPath">Node path</param>
		/// <param name="parentNode">Parent node to search</param>
		/// <returns>Node searched for; null otherwise</returns>
		private XmlNode findNode(String parentPath, XmlNode parentNode)
		{
			if(parentPath != "")
			{
				// Only the first character of the delimiter is used to split the key path.
				String[] pathNodes = parentPath.Split(NestedActivityReporter.KeyPathDelimeter.ToCharArray()[0]);
				String nodeStr = "";
				XmlNode foundNode = null;

				for(int counter = 0; counter < pathNodes.Length; counter++)
				{
					nodeStr = pathNodes[counter];
					// Empty segments from leading, trailing or doubled delimiters are skipped.
					if(nodeStr != "")
					{
						// The key goes into the XPath between double quotes, so a key that
						// contains a double quote makes the expression invalid and throws.
						foundNode = parentNode.SelectSingleNode("Message[@Key= \"" + nodeStr + "\"]");
						if(foundNode == null)
						{
							XmlElement newMsgElement = this._doc.CreateElement(XmlActivityReporter.xmlElementNameMsg);
							newMsgElement.SetAttribute(XmlActivityReporter.xmlAttrNameKey, nodeStr);
							foundNode = newMsgElement ;
							parentNode.AppendChild( foundNode );
						}
						parentNode = foundNode ;
					}
				}
			}
			return parentNode;
		}

		#endregion
	}
}
