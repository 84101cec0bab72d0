Imports Xunit

''' <summary>
''' ModuleGL's rules that the window, switch and capture jobs rest on.
''' </summary>
Public Class ModuleTests

    ''' <summary>
    ''' GetInputType's ranges name the groups of card codes that the controller reports.
    ''' </summary>
    <Fact>
    Public Sub GetInputTypeSortsTheCardCodesIntoTheirGroups()
        Dim aTypes() As ClassInputPoint.InputPortType = {ClassInputPoint.InputPortType.H_HDMI4, ClassInputPoint.InputPortType.HI_VGA4,
            ClassInputPoint.InputPortType.IP_VGA, ClassInputPoint.InputPortType.IP_CAMERA4, ClassInputPoint.InputPortType.MI_MAX}
        Dim aExpected() As InputType = {InputType.Input_HardWareNoFeedBack, InputType.Input_HardWareFeedBack, InputType.Input_IP,
            InputType.Input_IPCamera, InputType.Input_Unknown}
        curExternal.InputPoints.Clear()
        Try
            For Each aType In aTypes
                curExternal.InputPoints.Add(New ClassInputPoint With {.Type = aType})
            Next
            For i As Integer = 0 To aTypes.Length - 1
                Assert.Equal(aExpected(i), GetInputType(i))
            Next
            Assert.Equal(InputType.Input_Unknown, GetInputType(aTypes.Length))
        Finally
            curExternal.InputPoints.Clear()
        End Try
    End Sub
End Class
