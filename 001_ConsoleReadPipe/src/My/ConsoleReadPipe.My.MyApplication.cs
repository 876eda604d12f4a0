using System.Diagnostics;
using System.ComponentModel;
using System.CodeDom.Compiler;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.ApplicationServices;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic.Devices;
using Microsoft.VisualBasic;

namespace ConsoleReadPipe.My
{
	[EditorBrowsable(EditorBrowsableState.Never)]
	[GeneratedCode("MyTemplate", "8.0.0.0")]
	internal class MyApplication : ConsoleApplicationBase
	{
		[DebuggerNonUserCode]
		public MyApplication()
		{
		}
	}
}
