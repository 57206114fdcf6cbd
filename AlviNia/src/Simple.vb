Imports System.IO

Namespace AlviNia

	''' <summary>
	''' Settings class
	''' </summary>
	Public Class Simple

		''' <summary>
		''' get the global temp folder. 
		''' </summary>
		''' <value>directory</value>
		''' <returns>path to temp folder</returns>
		Public Shared ReadOnly Property TempFolder() As String
			Get
				' A failing lookup leaves s as Nothing, which is returned instead of an exception.
				On Error Resume Next

				Dim s As String = AlviNia.SelravioSettings.Settings(SelravioSettings.aSetting.TempPath)

				Return s

			End Get
		End Property

		Default Friend Property Settings(Setting As AlviNia.SelravioSettings.aSetting) As String
			Get
				On Error Resume Next

				Dim s As String = AlviNia.SelravioSettings.Settings(Setting)
				Return s

			End Get
			Set(value As String)
				' Failed writes raise their error to the caller.
				On Error GoTo 0
				AlviNia.SelravioSettings.Settings(Setting) = value
				Err.Clear()
			End Set
		End Property

	End Class

End Namespace
