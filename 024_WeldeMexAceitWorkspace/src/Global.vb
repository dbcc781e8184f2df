' Runs the one-time Xceed setup: it sets the license key and gives zip archives an in-memory temp
' folder, guarded by a flag.
Imports Xceed.Zip
Imports Xceed.FileSystem


Friend Module [Global]

	Private mXceedInitialized As Boolean
	Friend Sub InitializeXceed()
		If Not mXceedInitialized Then
			Licenser.LicenseKey = "YOUR-XCEED-LICENSE-KEY"
			ZipArchive.DefaultTempFolder = New MemoryFolder()
			mXceedInitialized = True
		End If
	End Sub

End Module
