''' <summary>
''' Opens a Windows Installer package through the COM installer object and edits its tables with SQL
''' views. It deletes every launch condition and the OnCheckSilentInstall action, sets ISSETUPDRIVEN
''' to 1, then commits. Any failure is printed and the method returns, so a caller looping over
''' files goes on to the next one.
''' </summary>
Module MSIDB
	Public Sub FixMSI(ByVal FN As String)
		Dim objMsi As WindowsInstaller.Database = Nothing, view As WindowsInstaller.View = Nothing
		Try
			Dim objInstaller As WindowsInstaller.Installer = CreateObject("WindowsInstaller.Installer")
			objMsi = objInstaller.OpenDatabase(FN, OpenMode.Input)
			Console.ForegroundColor = ConsoleColor.Green
			Console.WriteLine(NL & "- " & IO.Path.GetFileName(FN))
			Console.ResetColor()

			' Remove LaunchCondition
			view = objMsi.OpenView("Delete from LaunchCondition")
			view.Execute()
			Console.WriteLine("Removed: Launch Conditions")

			' Remove "OnCheckSilentInstall"
			view = objMsi.OpenView("Delete from InstallExecuteSequence where Action='OnCheckSilentInstall'")
			view.Execute()
			Console.WriteLine("Removed: OnCheckSilentInstall")

			' Remove Is Setup Driven
			view = objMsi.OpenView("Delete from Property where Property = 'ISSETUPDRIVEN'")
			view.Execute()
			Console.WriteLine("Removed: IsSetupDriven")

			' Add Is Setup Driven
			view = objMsi.OpenView("INSERT INTO Property (Property,Value) VALUES ('ISSETUPDRIVEN',1)")
			view.Execute()
			Console.WriteLine("Readded: IsSetupDriven")
			' Commit is reached only when all four statements succeed.
			objMsi.Commit()
		Catch ex As Exception
			Console.ForegroundColor = ConsoleColor.Yellow
			Console.WriteLine (NL & "- ERROR:")
			Console.ResetColor()
			Console.WriteLine(ex.Message)
		Finally
			' Let go of the package and its views now, not when they are collected.
			view = Nothing : objMsi = Nothing
			' Collecting and waiting for finalizers here lets the COM wrappers be finalized before
			' the next package is opened.
			GC.Collect()
			GC.WaitForPendingFinalizers()
		End Try
	End Sub
End Module
