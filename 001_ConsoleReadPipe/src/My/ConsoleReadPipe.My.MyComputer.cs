using System.Diagnostics;
using System.ComponentModel;
using System.CodeDom.Compiler;
using Microsoft.VisualBasic.CompilerServices;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic.Devices;
using Microsoft.VisualBasic;

namespace ConsoleReadPipe.My
{
	[EditorBrowsable(EditorBrowsableState.Never)]
	[GeneratedCode("MyTemplate", "8.0.0.0")]
	internal class MyComputer : Computer
	{
		[EditorBrowsable(EditorBrowsableState.Never), DebuggerHidden]
		public MyComputer()
		{
		}
	}
}
