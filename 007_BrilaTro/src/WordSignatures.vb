Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word

''' <summary>
''' This class should be used in future to house all Word Template processing capabilities,
''' including, filling in the document fields, removing content when requested etc.
''' </summary>
''' <remarks></remarks>
Public Class WordSignatures

    ''' <summary>
    ''' Gets the list of signature bookmarks in the Word document
    ''' </summary>
    ''' <param name="talveRexument"></param>
    ''' <returns>List of Word shapes</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSignatures(ByVal talveRexument As TalveRexument) As List(Of Microsoft.Office.Interop.Word.Shape)

        Dim shapeCollection As Shapes = Nothing

        Try

            Dim signatureShapes As New List(Of Microsoft.Office.Interop.Word.Shape)
            shapeCollection = talveRexument.WordDocument.Shapes

            ' A shape counts as a signature only if it is a rectangle, its name starts with a
            ' lowercase "s", and a bookmark with the same name lies in its anchor range.
            For Each shape As Microsoft.Office.Interop.Word.Shape In shapeCollection

                If shape.AutoShapeType = MsoAutoShapeType.msoShapeRectangle AndAlso shape.Name.StartsWith("s") Then

                    ' The COM Bookmarks collection is cast to IEnumerable so LINQ can query
                    ' it.
                    Dim bookmark = CType(shape.Anchor.Bookmarks, System.Collections.IEnumerable).Cast(Of Bookmark).
                        Where(Function(oRecord) oRecord.Name = shape.Name).FirstOrDefault

                    If Not bookmark Is Nothing Then
                        signatureShapes.Add(shape)
                    End If

                End If

            Next

            Return signatureShapes

        Catch ex As System.Exception
            ' Every failure is rethrown as ApplicationException with the original as inner
            ' exception.
            Throw New ApplicationException(ex.Message, ex)
        End Try

    End Function


    ''' <summary>
    ''' Toggles the visible state of the signature bookmarked shapes
    ''' </summary>
    ''' <remarks>
    ''' 
    ''' ??? No idea why we would need a Toggle here, as the visible state should not be directly
    ''' managed by the user anymore. We should simply use the ShowSignatures() function
    ''' below instead...
    ''' </remarks>
    Public Shared Sub ToggleSignatures(ByVal talveRexument As TalveRexument)

        Try

            Dim signatureShapes = GetSignatures(talveRexument)
            If signatureShapes.Count = 0 Then Exit Sub
            ' The first shape's state decides the new state for all shapes. msoTrue (-1)
            ' becomes 0 (msoFalse) and msoFalse (0) becomes -1 (msoTrue).
            Dim currentState As MsoTriState = signatureShapes.FirstOrDefault.Line.Visible
            For Each signatureShape As Microsoft.Office.Interop.Word.Shape In signatureShapes
                signatureShape.Line.Visible = Not currentState
            Next

        Catch ex As System.Exception
            Throw New ApplicationException(ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Shows or hides the signatures
    ''' </summary>
    ''' <param name="talveRexument">The document that contains the signatures</param>
    ''' <param name="showSignatures">A boolean value indicating whether to show or hide the signatures</param>
    ''' <remarks></remarks>
    Public Shared Sub ShowSignatures(ByVal talveRexument As TalveRexument, ByVal showSignatures As Boolean)

        Try

            ' Unlike ToggleSignatures, this does nothing when the document reports no
            ' signature support.
            If talveRexument.SignaturesSupported() Then

                Dim signatureShapes = GetSignatures(talveRexument)

                For Each signatureShape As Microsoft.Office.Interop.Word.Shape In signatureShapes
                    ' The Boolean converts to -1 (msoTrue) for True and 0 (msoFalse) for
                    ' False.
                    signatureShape.Line.Visible = showSignatures
                Next

            End If

        Catch ex As System.Exception
            Throw New ApplicationException(ex.Message, ex)
        End Try

    End Sub

End Class
