using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Linq;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic;

namespace ConsoleReadPipe
{
	/// <summary>
	/// Writes one tab-separated line per call to a per-day text file under the work folder. The
	/// file is opened and closed on each write, so no handle is held between calls.
	/// </summary>
	public class CLogs : IDisposable
	{
		private string _WorkDirecotry;
		private string _FileName;
		private long _MaxSizeFile;
		private long _MaxDayHistory;
		private string _FullNameFile;
		private bool _PrintDate;
		/// <summary>
		/// An empty or null Work_Folder keeps the default "Logs" folder next to the executable. If
		/// the folder cannot be created, the default is also kept and an event log entry is
		/// written. MaxDaySave 0 turns off deletion of old files.
		/// </summary>
		public CLogs(string Work_Folder = null, int MaxDaySave = 0)
		{
			_WorkDirecotry = Path.Combine(My.MyProject.Application.Info.DirectoryPath, "Logs");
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
					_WorkDirecotry = Work_Folder;
				}
			}
		}
		/// <summary>
		/// The file name pattern is formatted with "*" as a glob, so "Log_{0}.txt" matches every
		/// dated and numbered log. Age is counted in whole calendar days from the creation time to
		/// today. With MaxDay 7, a file created 8 days ago is returned.
		/// </summary>
		private List<FileInfo> GetFileToRemove(string Path, string FileName = "Log_{0}.txt", long MaxDay = 0L)
		{
			List<FileInfo> arrayList = new List<FileInfo>();
			string[] arrayOfStrings = Directory.GetFiles(Path, string.Format(FileName, "*"));
			int num1 = 0;
			int num = checked(arrayOfStrings.Length - 1);
			int num2 = 0;
			if (num >= 0)
			{
				num2 = num;
				for (num1 = 0; num1 <= num2; num1 = checked(num1 + 1))
				{
					string fileName = arrayOfStrings[num1];
					FileInfo fileInfo = new FileInfo(fileName);
					if (DateAndTime.DateDiff(DateInterval.Day, fileInfo.CreationTime, DateAndTime.Now.Date, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) > MaxDay)
					{
						arrayList.Add(fileInfo);
					}
				}
			}
			return arrayList;
		}
		public void WriteLog(string Description, string Section = "", string[] Options = null)
		{
			// The date in the file name is taken at every write, so a new file starts after
			// midnight without any reset.
			_FullNameFile = _WorkDirecotry + Conversions.ToString(Path.DirectorySeparatorChar) + string.Format(_FileName, DateAndTime.Now.ToString("yyMMdd"));
			long num;
			// Rollover only applies when MaxSizeOfFile is above zero. The loop adds _1, _2, ...
			// after the date until it finds a file that is missing or no larger than the limit.
			// For example, Log_240105.txt over the limit leads to a write to Log_240105_1.txt.
			if (_MaxSizeFile > 0L && File.Exists(_FullNameFile))
			{
				num = 1L;
				while (File.Exists(_FullNameFile) && new FileInfo(_FullNameFile).Length > _MaxSizeFile)
				{
					_FullNameFile = _WorkDirecotry + Conversions.ToString(Path.DirectorySeparatorChar) + string.Format(_FileName, DateAndTime.Now.ToString("yyMMdd") + "_" + Conversions.ToString(num));
					num = checked(num + 1L);
				}
			}
			try
			{
				StreamWriter streamWriter = new StreamWriter(_FullNameFile, true, Encoding.UTF8);
				try
				{
					string text = "";
					if (Options != null)
					{
						text = string.Join("\t", Options);
					}
					// Each field is tab-separated. With PrintDate off, the line starts with an
					// empty field followed by a tab.
					string text1 = string.Format("{0}\t{1}\t{2}\t{3}", Interaction.IIf(_PrintDate, "[" + GetInstantTime() + "]", ""), Description, Section, text);
					streamWriter.WriteLine(text1);
					streamWriter.Close();
				}
				finally
				{
					if (streamWriter != null)
					{
						((IDisposable)streamWriter).Dispose();
					}
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				string message = ex.Message;
				EventLog.WriteEntry(My.MyProject.Application.Info.AssemblyName, message, EventLogEntryType.Error);
				ProjectData.ClearProjectError();
			}
			// The age cleanup runs after every write, not once per day. It is skipped when the
			// folder holds one file or fewer.
			if (_MaxDayHistory > 0L && Directory.GetFiles(_WorkDirecotry).Length > 1)
			{
				List<FileInfo>.Enumerator enumerator = GetFileToRemove(_WorkDirecotry, _FileName, _MaxDayHistory).GetEnumerator();
				while (enumerator.MoveNext())
				{
					FileInfo current = enumerator.Current;
					try
					{
						current.Delete();
					}
					catch (Exception ex4)
					{
						ProjectData.SetProjectError(ex4);
						string message = ex4.Message;
						EventLog.WriteEntry(My.MyProject.Application.Info.AssemblyName, message, EventLogEntryType.Error);
						ProjectData.ClearProjectError();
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
		public string WorkDirecotry
		{
			get
			{
				return _WorkDirecotry;
			}
			set
			{
				_WorkDirecotry = value;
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
			int hour = dateTime.Hour;
			string hs = hour.ToString("00");
			int minute = dateTime.Minute;
			string ms = minute.ToString("00");
			int second = dateTime.Second;
			string ss = second.ToString("00");
			int millisecond = dateTime.Millisecond;
			string mss = millisecond.ToString("000");
			// All parts come from one reading of the clock. Example output: "14.05.09:123 -- ".
			return hs + "." + ms + "." + ss + ":" + mss + " -- ";
		}
		private bool CheckFolder(string Folder)
		{
			bool result = default(bool);
			string text = "";
			string root;
			// Paths of 3 characters or fewer, such as "C:\", are never created and return false,
			// so the default folder is kept.
			if (Folder.Length > 3)
			{
				// The root is the server, such as \\server\, for a UNC path, empty for a path that
				// starts with a separator, and the drive, such as "C:", otherwise. Folders are
				// then created one level at a time beneath it.
				root = Conversions.ToString(Interaction.IIf(Folder.StartsWith("\\\\"), Folder.Substring(0, checked(Folder.IndexOf("\\", 2) + 1)), Interaction.IIf(Folder.StartsWith(Conversions.ToString(System.IO.Path.DirectorySeparatorChar)), "", Folder.Substring(0, 2))));
                if (Operators.CompareString(root, "", false) != 0)
                {
                    Folder = Folder.Substring(root.Length);
                }

                char separator = System.IO.Path.DirectorySeparatorChar;
                string[] tx = Folder.Split(new[] { separator });
				for (int ii = 0, loopTo = checked(tx.Length - 1); ii <= loopTo; ii = checked(ii + 1))
				{
					string currentieme = tx[ii];
					text = text + currentieme +"\\";
					if (!Directory.Exists(root + text))
					{
						try
						{
							// Empty segments from doubled or leading separators are skipped rather
							// than created.
							if (Operators.CompareString(currentieme, "", false) != 0)
							{
								Directory.CreateDirectory(root + text);
							}
						}
						catch (Exception ex)
						{
							ProjectData.SetProjectError(ex);
							result = false;
							ProjectData.ClearProjectError();
							return result;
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
