' Stand-in for the automation objects of Windows Installer (msi.dll), which only Windows has.
' It holds only what MSIDB calls and hands each SQL statement to msibuild from Debian's msitools.
Public Class Installer
	Public Function OpenDatabase(ByVal DatabasePath As String, ByVal OpenMode As Object) As Database
		Return New Database(DatabasePath)
	End Function
End Class

Public Class Database
	Private ReadOnly Path As String
	' Statements run on this working copy: nothing reaches the package before Commit (transact mode).
	Private ReadOnly Work As String = IO.Path.GetTempFileName()

	Friend Sub New(ByVal DatabasePath As String)
		Path = DatabasePath
		IO.File.Copy(Path, Work, True)
	End Sub

	Public Function OpenView(ByVal Sql As String) As View
		Return New View With {.Work = Work, .Sql = Sql}
	End Function

	Public Sub Commit()
		IO.File.Copy(Work, Path, True)
	End Sub

	' A database let go drops its working copy, and with it what was not committed.
	Protected Overrides Sub Finalize()
		IO.File.Delete(Work)
	End Sub
End Class

Public Class View
	Friend Work, Sql As String

	Public Sub Execute()
		' msibuild refuses a bare number for a text column, where Windows Installer stores it as its text;
		' it takes a quoted number for a text and an integer column alike, so numbers in VALUES are handed on quoted.
		Dim q = Sql
		Dim i = q.IndexOf("VALUES", StringComparison.OrdinalIgnoreCase)
		If i >= 0 Then q = q.Substring(0, i) & Text.RegularExpressions.Regex.Replace(q.Substring(i), "'[^']*'|(?<=[(,]\s*)-?\d+(?=\s*[,)])", Function(m) If(m.Value.StartsWith("'"), m.Value, "'" & m.Value & "'"))
		' msibuild's DELETE removes only every other matching row, where Windows Installer removes them all,
		' so a DELETE runs again until it leaves the package unchanged.
		Dim again = q.TrimStart().StartsWith("DELETE", StringComparison.OrdinalIgnoreCase)
		Dim before As Byte()
		Do
			before = IO.File.ReadAllBytes(Work)
			Dim p = Process.Start(New ProcessStartInfo("msibuild", Quote(Work) & " -q " & Quote(q)) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
			Dim err = p.StandardError.ReadToEnd()
			p.StandardOutput.ReadToEnd()
			p.WaitForExit()
			If p.ExitCode <> 0 Then Throw New Exception(err.Trim())
		Loop While again AndAlso Not before.SequenceEqual(IO.File.ReadAllBytes(Work))
	End Sub

	Private Shared Function Quote(ByVal s As String) As String
		Return """" & s.Replace("\", "\\").Replace("""", "\""") & """"
	End Function
End Class
