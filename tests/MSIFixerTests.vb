' Each test starts the built program as a user does, on packages that msibuild makes.
Public Class MSIFixerTests
	Implements IDisposable

	''' <summary>
	''' A fresh random folder under the temp path holds every package a test makes, and Dispose
	''' removes it.
	''' </summary>
	Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

	Private Shared Function Run(ByVal Exe As String, ByVal ParamArray Args As String()) As String
		' Each argument is wrapped in double quotes, so a path with a space, such as "a b.msi",
		' arrives as one argument.
		Dim p = Process.Start(New ProcessStartInfo(Exe, String.Join(" ", Args.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
		' Input is closed at once, so any read of input by the started program gets end of input
		' instead of waiting.
		p.StandardInput.Close()
		' All output is read before WaitForExit, so a full output pipe cannot stall the child.
		Dim out = p.StandardOutput.ReadToEnd()
		p.WaitForExit()
		Return out
	End Function

	Private Shared Function Fixer(ByVal ParamArray Args As String()) As String
		Return Run("mono", Args.Prepend(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MSIFixer.exe")).ToArray())
	End Function

	Private Function Package(ByVal Name As String, ByVal ParamArray Sql As String()) As String
		Dim fn = Path.Combine(Dir, Name)
		Directory.CreateDirectory(Path.GetDirectoryName(fn))
		' msibuild gets the package path, then a "-q" before each statement, run in the order
		' given, so tables are created before rows go into them.
		Run("msibuild", Sql.SelectMany(Function(q) {"-q", q}).Prepend(fn).ToArray())
		Return fn
	End Function

	' Three launch conditions, OnCheckSilentInstall and one other action, ISSETUPDRIVEN = 0 and one other property.
	Private Function Package(ByVal Name As String) As String
		Return Package(Name, "CREATE TABLE LaunchCondition (Condition CHAR(72) PRIMARY KEY Condition)",
			"CREATE TABLE InstallExecuteSequence (Action CHAR(72), Sequence INT PRIMARY KEY Action)",
			"CREATE TABLE Property (Property CHAR(72), Value CHAR(72) PRIMARY KEY Property)",
			"INSERT INTO LaunchCondition (Condition) VALUES ('A')", "INSERT INTO LaunchCondition (Condition) VALUES ('B')",
			"INSERT INTO LaunchCondition (Condition) VALUES ('C')",
			"INSERT INTO InstallExecuteSequence (Action,Sequence) VALUES ('OnCheckSilentInstall',10)",
			"INSERT INTO InstallExecuteSequence (Action,Sequence) VALUES ('InstallFiles',20)",
			"INSERT INTO Property (Property,Value) VALUES ('ISSETUPDRIVEN','0')", "INSERT INTO Property (Property,Value) VALUES ('Other','x')")
	End Function

	' The rows of a table, without msiinfo's three header lines.
	Private Shared Function Rows(ByVal Package As String, ByVal Table As String) As String()
		' Sorting makes comparisons independent of row order; for example, a fixed
		' InstallExecuteSequence gives just "InstallFiles", a tab and "20".
		Return Run("msiinfo", "export", Package, Table).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Skip(3).OrderBy(Function(r) r).ToArray()
	End Function

	''' <summary>
	''' A fixed package has no launch conditions and no OnCheckSilentInstall, and ISSETUPDRIVEN is
	''' 1, while other rows stay as they were.
	''' </summary>
	Private Shared Sub AssertFixed(ByVal Package As String)
		Assert.Empty(Rows(Package, "LaunchCondition"))
		Assert.Equal({"InstallFiles" & vbTab & "20"}, Rows(Package, "InstallExecuteSequence"))
		Assert.Equal({"ISSETUPDRIVEN" & vbTab & "1", "Other" & vbTab & "x"}, Rows(Package, "Property"))
	End Sub

	<Fact>
	Public Sub FixesOnePackage()
		Dim fn = Package("a b.msi")
		Fixer(fn)
		AssertFixed(fn)
	End Sub

	<Fact>
	Public Sub FixesAFolderAndGoesOnPastAFailedPackage()
		Dim first = Package("a.msi"), second = Package("sub/b.msi")
		' This package has only a Property table and no ISSETUPDRIVEN row, so fixing it fails, and
		' its bytes must stay the same.
		Dim bad = Package("sub/bad.msi", "CREATE TABLE Property (Property CHAR(72) PRIMARY KEY Property)")
		Dim before = File.ReadAllBytes(bad)
		Dim out = Fixer(Dir)
		Assert.Contains("- ERROR:", out)
		Assert.Equal(before, File.ReadAllBytes(bad))
		Assert.Contains("- MSI Fixer Done", out)
		AssertFixed(first)
		AssertFixed(second)
	End Sub

	<Fact>
	Public Sub RefusesToRunWithoutAnArgument()
		Dim out = Fixer()
		Assert.Contains("- ERROR: No arguments specified", out)
		Assert.DoesNotContain("MSI Fixer Done", out)
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		' RefusesToRunWithoutAnArgument makes no package, so the folder may not exist.
		If Directory.Exists(Dir) Then Directory.Delete(Dir, True)
	End Sub
End Class
