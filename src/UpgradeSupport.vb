''' <summary>
''' Keeps one shared Excel.GlobalClass instance that any code in the assembly can reach.
''' </summary>
Module UpgradeSupport
	Friend ExcelGlobal_definst As New Excel.GlobalClass
	
End Module
