' Turns a TargetChips value into a new ITarget instance. The version is passed on only to the
' C8051F130 target; every other supported chip is created with its parameterless constructor. Any
' value without a case, such as Header, is logged and raised as an InvalidOperationException.
Imports CALVEREX.FirmwareProgrammer.Logging

Public Class TargetFactory

#Region " Private Fields "

    Private _descriptions As List(Of String)

#End Region

    Public Shared Function CreateTarget(ByVal target As TargetChips, ByVal version As Version) As ITarget
        Dim newTarget As ITarget = Nothing

        Select Case target
            Case TargetChips.C8051F130
                newTarget = New TargetC8051F130(version)
            Case TargetChips.C8051F130Bootloader
                newTarget = New TargetC8051F130Bootloader
            Case TargetChips.DS89C450
                newTarget = New TargetDS89C450
            Case TargetChips.W78E54
                newTarget = New TargetW78E54
            Case TargetChips.W78E58
                newTarget = New TargetW78E58
            Case TargetChips.W77E516
                newTarget = New TargetW77E516
            Case TargetChips.PIC
                newTarget = New TargetPic
            Case TargetChips.PIC16F716
                newTarget = New TargetPic16F716
            Case TargetChips.PIC16F883
                newTarget = New TargetPic16F883
            ' Because this branch always throws, the function never returns Nothing.
            Case Else
                Dim message As String = _
                    String.Format("Could not create a target for {0}: The target is not configured in the factory.", _
                                  target)

                Log.Error(message)
                Throw New InvalidOperationException(message)
        End Select

        Return newTarget
    End Function

End Class
