''' <summary>
''' Shared helpers report the app's startup folder, assembly details and executable timestamp,
''' detect another running process by name, and replace tag-delimited text spans.
''' </summary>
Friend Class App
	Public Shared ReadOnly Property Path() As String
		Get
			Return System.Windows.Forms.Application.StartupPath
		End Get
	End Property
	Public Shared ReadOnly Property EXEName() As String
		Get
			Return My.Application.Info.AssemblyName
		End Get
	End Property
	Public Shared ReadOnly Property Version() As String
		Get
			Return My.Application.Info.Version.ToString
		End Get
	End Property
	Public Shared ReadOnly Property Title() As String
		Get
			Return My.Application.Info.Title
		End Get
	End Property
	Public Shared ReadOnly Property UpdateDate() As String
		Get
			' Assumes the executable file is named after the assembly and sits in the startup
			' folder.
			Dim FilePath = Path + "\" + EXEName + ".exe"
			Dim fi As New System.IO.FileInfo(FilePath)
			Return Format(fi.LastWriteTime, "yyyy-MM-dd HH:mm:ss")
		End Get
	End Property
	Public Shared ReadOnly Property PrevInstance() As Boolean
		Get
			Dim pName() As System.Diagnostics.Process
			pName = System.Diagnostics.Process.GetProcessesByName(EXEName)
			' The list includes this process, so any count above one means another copy is
			' running.
			If pName.Length > 1 Then
				Return True
			End If
			Return False
		End Get
	End Property
	Public Shared Function ReplaceString(Target As String, LeftTag As String, RightTag As String, Optional NewTag As String = "") As String
		Dim ltp = Target.IndexOf(LeftTag)
		If ltp < 0 Then Return Target
		Dim l = Left(Target, ltp)
		Dim r = Right(Target, Target.Length - ltp)
		' RightTag is searched only from the LeftTag position onward.
		Dim rtp = r.IndexOf(RightTag)
		If rtp < 0 Then Return Target
		r = Right(r, r.Length - rtp - RightTag.Length)
		' The recursion replaces every span, e.g. "a[x]b[y]c" with "[" and "]" becomes "ab[y]c",
		' then "abc".
		Return ReplaceString(l + NewTag + r, LeftTag, RightTag, NewTag)
	End Function
End Class
