/*
 * Appends tab-separated lines to a daily text log file, and after each write deletes log files
 * older than a set number of days. The constructor settles the folder: a requested folder is
 * created level by level through CheckFolder, and the Logs folder beside the application is kept
 * when that fails or no folder is given. WriteLog builds the file name from the FileName pattern
 * and today's date, moves on to numbered files when a size limit is set, then uses GetFileToRemove
 * for the cleanup. Errors go to the Windows event log and are not thrown to the caller.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text;
using Microsoft.VisualBasic;

namespace ConsoleReadPipe
{
	public class CLogs : IDisposable
	{
		private string _WorkDirectory;
		private string _FileName;
		private long _MaxSizeFile;
		private long _MaxDayHistory;
		private string _FullNameFile;
		private bool _PrintDate;
		/// <summary>
		/// A MaxDaySave of 0 turns off the cleanup in WriteLog.
		/// </summary>
		public CLogs(string Work_Folder = null, int MaxDaySave = 0)
		{
			_WorkDirectory = Path.Combine(My.MyProject.Application.Info.DirectoryPath, "Logs");
			_FileName = "Log_{0}.txt";
			_MaxSizeFile = 0L;
			_MaxDayHistory = 0L;
			_FullNameFile = "";
			_PrintDate = true;
			_MaxDayHistory = MaxDaySave;
			if (Work_Folder != null && Work_Folder.Length > 0)
			{
				if (!CheckFolder(Work_Folder))
				{
					EventLog.WriteEntry(My.MyProject.Application.Info.AssemblyName, "Error Make Work Folder", EventLogEntryType.Error);
				}
				else
				{
					_WorkDirectory = Work_Folder;
				}
			}
		}
		/// <summary>
		/// Files are matched by putting "*" into the pattern's placeholder, so "Log_{0}.txt" finds
		/// every "Log_*.txt". Age is counted in whole days from a file's creation time to today's
		/// date: with MaxDay 7, a file created eight days ago is returned and one created seven
		/// days ago is kept.
		/// </summary>
		private List<FileInfo> GetFileToRemove(string Path, string FileName = "Log_{0}.txt", long MaxDay = 0L)
		{
			List<FileInfo> filesToRemove = new List<FileInfo>();
			foreach (string fileName in Directory.GetFiles(Path, string.Format(FileName, "*")))
			{
				FileInfo fileInfo = new FileInfo(fileName);
				if (DateAndTime.DateDiff(DateInterval.Day, fileInfo.CreationTime, DateAndTime.Now.Date) > MaxDay)
				{
					filesToRemove.Add(fileInfo);
				}
			}
			return filesToRemove;
		}
		public void WriteLog(string Description, string Section = "", string[] Options = null)
		{
			_FullNameFile = _WorkDirectory + Path.DirectorySeparatorChar + string.Format(_FileName, DateAndTime.Now.ToString("yyMMdd"));
			long fileNumber;
			// Rollover example: with MaxSizeFile 1000 and today's file at 1500 bytes, the loop
			// tries the "_1" file, then "_2" and so on, stopping at the first that is missing or
			// not over the limit; FullFileName then reports that name.
			if (_MaxSizeFile > 0L && File.Exists(_FullNameFile))
			{
				fileNumber = 1L;
				while (File.Exists(_FullNameFile) && new FileInfo(_FullNameFile).Length > _MaxSizeFile)
				{
					_FullNameFile = _WorkDirectory + Path.DirectorySeparatorChar + string.Format(_FileName, DateAndTime.Now.ToString("yyMMdd") + "_" + fileNumber);
					fileNumber++;
				}
			}
			try
			{
				using (StreamWriter streamWriter = new StreamWriter(_FullNameFile, true, Encoding.UTF8))
				{
					string options = "";
					if (Options != null)
					{
						options = string.Join("\t", Options);
					}
					// Each field is tab-separated. With PrintDate off, the line starts with an
					// empty field followed by a tab.
					string line = string.Format("{0}\t{1}\t{2}\t{3}", _PrintDate ? "[" + GetInstantTime() + "]" : "", Description, Section, options);
					streamWriter.WriteLine(line);
				}
			}
			catch (Exception ex)
			{
				EventLog.WriteEntry(My.MyProject.Application.Info.AssemblyName, ex.Message, EventLogEntryType.Error);
			}
			// Cleanup runs only when history days are set and the folder holds more than one file
			// of any kind; a failed delete is logged and the remaining files are still tried.
			if (_MaxDayHistory > 0L && Directory.GetFiles(_WorkDirectory).Length > 1)
			{
				foreach (FileInfo fileToRemove in GetFileToRemove(_WorkDirectory, _FileName, _MaxDayHistory))
				{
					try
					{
						fileToRemove.Delete();
					}
					catch (Exception ex)
					{
						EventLog.WriteEntry(My.MyProject.Application.Info.AssemblyName, ex.Message, EventLogEntryType.Error);
					}
				}
			}
		}
		public bool PrintDate
		{
			get
			{
				return _PrintDate;
			}
			set
			{
				_PrintDate = value;
			}
		}
		public string FullFileName
		{
			get
			{
				return _FullNameFile;
			}
		}
		public string WorkDirectory
		{
			get
			{
				return _WorkDirectory;
			}
			set
			{
				_WorkDirectory = value;
			}
		}
		public string FileName
		{
			get
			{
				return _FileName;
			}
			set
			{
				_FileName = value;
			}
		}
		public long MaxSizeOfFile
		{
			get
			{
				return _MaxSizeFile;
			}
			set
			{
				_MaxSizeFile = value;
			}
		}
		public long MaxDayHistory
		{
			get
			{
				return _MaxDayHistory;
			}
			set
			{
				_MaxDayHistory = value;
			}
		}
		private string GetInstantTime()
		{
			DateTime dateTime = DateAndTime.Now;
			// All parts come from one reading of the clock. Example output: "14.05.09:123 -- ".
			return dateTime.Hour.ToString("00") + "." + dateTime.Minute.ToString("00") + "." + dateTime.Second.ToString("00") + ":" + dateTime.Millisecond.ToString("000") + " -- ";
		}
		private bool CheckFolder(string Folder)
		{
			bool result = false;
			string path = "";
			string root;
			// Paths of three characters or fewer return false without creating anything.
			if (Folder.Length > 3)
			{
				// The root is the server, such as \\server\, for a UNC path, empty for a path that
				// starts with a separator, and the drive, such as "C:", otherwise. Folders are
				// then created one level at a time beneath it.
				root = Folder.StartsWith("\\\\") ? Folder.Substring(0, Folder.IndexOf("\\", 2) + 1) : Folder.StartsWith(System.IO.Path.DirectorySeparatorChar.ToString()) ? "" : Folder.Substring(0, 2);
                if (root != "")
                {
                    Folder = Folder.Substring(root.Length);
                }

                // Example: "C:\Logs\App" leaves "\Logs\App", which splits into "", "Logs" and
                // "App"; the empty first part only checks "C:\", then "C:\Logs\" and
                // "C:\Logs\App\" are created if missing. Any failed create returns false at once.
                string[] folderNames = Folder.Split(System.IO.Path.DirectorySeparatorChar);
				foreach (string folderName in folderNames)
				{
					path = path + folderName +"\\";
					if (!Directory.Exists(root + path))
					{
						try
						{
							if (folderName != "")
							{
								Directory.CreateDirectory(root + path);
							}
						}
						catch (Exception)
						{
							return false;
						}
					}
				}
				result = true;
			}
			return result;
		}

		public void Dispose()
		{
		}

		public void Dispose1()
		{
		}

		void IDisposable.Dispose()
		{
			Dispose1();
		}
	}
}
