' Holds two shared module fields: a user count starting at zero and a licensing flag starting
' False.
Namespace AlviNia
Module ZUGFeRDCache
	Public HighestUserCount As Integer = 0
	Public SomethingIsLicensed As Boolean = False

End Module
End Namespace
