''' <summary>
''' Treats the whole command line as one path. A file gets FixMSI; a directory gets FixMSI on every
''' .msi file beneath it. The program then waits for a key.
''' </summary>
Module Main
	Public NL As String = Environment.NewLine
	''' <summary>
	''' Quotes are stripped so that a quoted path with spaces matches the file system.
	''' </summary>
	Public CMD As String = Command.Replace(Chr(34), "")
	Sub Main()
		' Information
		Console.WriteLine("MSI Fixer " & My.Application.Info.Version.ToString)
		Console.WriteLine("--------------------")

		' Check arguments flow
		If Command() = Nothing Then
			Console.ForegroundColor = ConsoleColor.Yellow
			Console.WriteLine(NL & "- ERROR: No arguments specified")
			Console.ReadKey()
			Exit Sub
		End If

		' If the command is a file do command
		If IO.File.Exists(CMD) Then
			FixMSI(CMD)
		ElseIf IO.Directory.Exists(CMD) Then
			For Each fi In My.Computer.FileSystem.GetFiles(CMD, FileIO.SearchOption.SearchAllSubDirectories, "*.msi")
				FixMSI(fi)
			Next
		End If
		Console.ForegroundColor = ConsoleColor.Green
		Console.WriteLine(NL & "- MSI Fixer Done")
		Console.ReadKey()
	End Sub
End Module
