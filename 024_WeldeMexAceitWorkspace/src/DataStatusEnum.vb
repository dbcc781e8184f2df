Imports WeldeMex.Aceit.Util


''' <summary>
''' Values after None are numbered implicitly: HasData is 1, NotApplicable 2 and
''' PasswordRequired 3. Reordering the members changes the numbers COM clients see.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
Public Enum DataStatusEnum

	[Error] = -1 'an error occurred
	None = 0 'the file is empty (or does not exist on disk)
	HasData 'the file contains data
	NotApplicable 'the operation is not applicable for the current file type
	PasswordRequired 'the file is encrypted and no password is available

End Enum
