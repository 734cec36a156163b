' Finds the ucInsert that contains a given control by following its Parent chain upward. It
' returns the first object whose type is exactly ucInsert, or Nothing when the chain ends.
Namespace My.UserControls
	Module UserControls

		Private Property ExampleObject As ucInsert

		Public Function GetUserControlInsert(ByVal oObject As Object) As ucInsert
			Dim oucInsert As ucInsert = Nothing
			Try
				If Not IsNothing(oObject) Then
					' A throwaway ucInsert is created only to get its type. The Finally block
					' disposes of it at every recursion level, so each level creates a new one.
					If IsNothing(ExampleObject) Then ExampleObject = New ucInsert
					If oObject.GetType Is ExampleObject.GetType Then
						oucInsert = oObject
					Else
						' Parent is accessed late-bound. An object without a Parent member throws,
						' and the error comes back wrapped in a BrilaTroException.
						oucInsert = UserControls.GetUserControlInsert(oObject.Parent)
					End If
				End If
			Catch ex As Exception
				Throw New BrilaTroException(ex.Message, ex)
			Finally
				If Not IsNothing(ExampleObject) Then
					ExampleObject.Dispose()
					ExampleObject = Nothing
				End If
			End Try
			Return oucInsert
		End Function

	End Module
End Namespace
