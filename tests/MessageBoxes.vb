Imports System.Windows.Forms
Imports Xunit

' The boxes are found through Application.OpenForms, which all threads share.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module MessageBoxes
    ' Runs the call and closes each message box that it shows; returns their captions.
    Function CloseBoxes(action As Action) As List(Of String)
        Dim captions As New List(Of String)
        Using tmr As New Timer With {.Interval = 50}
            AddHandler tmr.Tick, Sub()
                                     For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                         captions.Add(f.Text)
                                         f.Close()
                                     Next
                                 End Sub
            tmr.Start()
            action()
        End Using
        Return captions
    End Function
End Module
