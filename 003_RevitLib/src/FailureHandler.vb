' Handles failures that Revit raises while a transaction is being committed, by acting as its
' failure preprocessor. Each failure message has its description and severity copied into the
' public fields, and warnings are deleted. Other severities are resolved according to the mode
' given to the constructor: Delete removes every failing element and commits, while Cancel rolls
' the transaction back. The parameterless constructor sets neither the mode nor the fields.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB

Public Class FailureHandler
    Implements Autodesk.Revit.DB.IFailuresPreprocessor
    Public ErrorMessage As String
    Public ErrorSeverity As String
    ''' <summary>
    ''' Decides what happens to non-warning failures; with a value other than Delete or Cancel they
    ''' are left as they are, and the method returns Continue.
    ''' </summary>
    Private FailurePType As TransactionFailureProcessing

    Public Sub New()
    End Sub

    Public Sub New(ByVal fType As TransactionFailureProcessing)
        FailurePType = fType
        ErrorMessage = ""
        ErrorSeverity = ""
    End Sub

    Public Function PreprocessFailures(ByVal failuresAccessor As Autodesk.Revit.DB.FailuresAccessor) As Autodesk.Revit.DB.FailureProcessingResult Implements Autodesk.Revit.DB.IFailuresPreprocessor.PreprocessFailures
        Dim failureMessages As IList(Of FailureMessageAccessor) = failuresAccessor.GetFailureMessages()

        For Each failureMessageAccessor As FailureMessageAccessor In failureMessages
            Dim failId As FailureDefinitionId = failureMessageAccessor.GetFailureDefinitionId()

            Try
                ' The public fields hold only the last message read, because each failure
                ' overwrites them.
                ErrorMessage = failureMessageAccessor.GetDescriptionText()
            Catch ex As Exception
                ErrorMessage = "Error"
            End Try
            Try
                'declare a failure category
                Dim FailSeverity As FailureSeverity = failureMessageAccessor.GetSeverity()
                ErrorSeverity = FailSeverity.ToString()
                'if the Failure is a warning, delete it
                If FailSeverity = FailureSeverity.Warning Then
                    failuresAccessor.DeleteWarning(failureMessageAccessor)
                Else
                    'if Failure is a type of rule and is problematic, deal with it
                    If FailurePType = TransactionFailureProcessing.Delete Then
                        ' Collects ids from all failure messages, not only the current one, so a
                        ' single deletion clears every failing element before the commit goes
                        ' ahead.
                        Dim FailingElements As New List(Of ElementId)
                        For Each failureMessage As FailureMessageAccessor In failuresAccessor.GetFailureMessages()
                            FailingElements.AddRange(failureMessage.GetFailingElementIds)
                        Next

                        failuresAccessor.DeleteElements(FailingElements)
                        'make an error to the user
                        TaskDialog.Show("Error", "Some problematic elements have been deleted")
                        Return FailureProcessingResult.ProceedWithCommit
                    ElseIf FailurePType = TransactionFailureProcessing.Cancel Then
                        TaskDialog.Show("Error", "Done, failure resolution cancelled")
                        Return FailureProcessingResult.ProceedWithRollBack
                    End If
                End If
            Catch ex As Exception
                ' An exception while reading severity or resolving a failure skips to the next
                ' message instead of ending the preprocessor.
                Continue For
            End Try
        Next
        ' Reached when every message was a warning or no mode applied.
        Return FailureProcessingResult.Continue

    End Function
End Class
