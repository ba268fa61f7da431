Imports System.Security.Cryptography
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Reflection
Imports Act.Shared

Namespace ListView4Act
Partial Public Module General
    ''' <summary>
    ''' Walks a form's child collections through late binding and calls SetHeadersFromGroup on each
    ''' member whose probed count or maximum reads zero, but only when a rebuild is triggered. Three
    ''' Static locals keep the last form's name, its window handle and the list of members gathered,
    ''' so they persist across calls and are shared by every caller of the module. The work runs in
    ''' five passes, over Controls, ColumnHeaders, Rows, HScrollBar and Host, each guarded by its
    ''' own Try so a collection the form lacks ends only that pass. Within a pass, nine guarded
    ''' probes run per member, so one member can reach SetHeadersFromGroup several times, and
    ''' exceptions raised inside the passes are swallowed.
    ''' </summary>
    Friend Sub ApplyListViewLayout(ByRef Form As Form, Optional ByVal ForceReset As Boolean = True)
        'Reset variables
        Static CurrentForm As String
        ' Window handle of the last processed form; comparing it with the current handle means a
        ' form whose handle was recreated, or a different form with the same name, still triggers
        ' a fresh pass.
        Static HwndC1 As IntPtr
        ' Members gathered across the five passes, rebuilt from empty on each rebuild.
        Static CList As ArrayList

        ' Holding the form as Object makes every member access below late-bound, so Rows,
        ' HScrollBar, Host and ColumnHeaders resolve at run time against the actual form type and
        ' throw when absent instead of failing to compile.
        Dim FormCon As Object = Form
        ' Or does not short-circuit, so all three tests run, and reading Form.Handle creates the
        ' window handle if it does not exist yet. With the default ForceReset of True every call
        ' rebuilds; a second call with False on the same form with an unchanged handle does
        ' nothing at all.
        If (CurrentForm = Form.Name) = False Or ForceReset Or HwndC1.ToInt32 <> Form.Handle.ToInt32 Then 'Reset 
            '1. Reset Static Variables
            CList = New ArrayList
            ' This name and the handle below are what a later call with ForceReset False compares
            ' against.
            CurrentForm = Form.Name
            HwndC1 = Form.Handle
            Dim Obj
            Try
                Try
                    ' If the form has no Controls member or enumeration fails, the rest of this
                    ' pass is abandoned and control moves to the ColumnHeaders pass.
                    For Each Obj In FormCon.Controls
                        ' The first pass appends without an IndexOf check because CList was just
                        ' replaced with an empty list.
                        CList.Add(Obj)
                        Try
                            ' Each probe is its own Try: when Obj lacks the member, the member is
                            ' Nothing or SetHeadersFromGroup throws, only that probe is skipped
                            ' and the next one still runs. A probe fires only when the value is
                            ' exactly 0; a control with Controls.Count 0 and Rows.Count 0 is
                            ' passed to SetHeadersFromGroup twice.
                            If Obj.Controls.Count = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            ' The nested path ColumnHeaders.Rows must resolve in full; a member
                            ' whose ColumnHeaders is Nothing throws here and this probe is
                            ' skipped.
                            If Obj.ColumnHeaders.Rows.Maximum = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.ColumnHeaders.Rows.Count = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.Rows.Count = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.Rows.Maximum = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            ' Count and Maximum are probed separately on HScrollBar and Host, so
                            ' whichever of the two the member has decides; if both exist and read
                            ' 0, the call happens twice.
                            If Obj.HScrollBar.Count = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.HScrollBar.Maximum = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.Host.Count = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.Host.Maximum = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                    Next
                Catch EX As Exception
                End Try

                Try
                    For Each Obj In FormCon.ColumnHeaders
                        ' IndexOf returns -1 when the object is absent, so an object collected in
                        ' an earlier pass is not added again, although its probes still run and
                        ' may call SetHeadersFromGroup once more.
                        If CList.IndexOf(Obj) <= -1 Then CList.Add(Obj)
                        Try
                            If Obj.Controls.Count = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.ColumnHeaders.Rows.Maximum = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.ColumnHeaders.Rows.Count = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.Rows.Count = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.Rows.Maximum = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.HScrollBar.Count = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.HScrollBar.Maximum = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.Host.Count = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.Host.Maximum = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                    Next
                Catch EX As Exception
                End Try

                Try
                    ' Rows pass, applying the same probe set as the Controls pass to each element
                    ' the form's Rows yields.
                    For Each Obj In FormCon.Rows
                        If CList.IndexOf(Obj) <= -1 Then CList.Add(Obj)
                        Try
                            If Obj.Controls.Count = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.ColumnHeaders.Rows.Maximum = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.ColumnHeaders.Rows.Count = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.Rows.Count = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.Rows.Maximum = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.HScrollBar.Count = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.HScrollBar.Maximum = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.Host.Count = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.Host.Maximum = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                    Next
                Catch EX As Exception
                End Try

                Try
                    ' HScrollBar is enumerated as a collection; if the form's HScrollBar is not
                    ' enumerable, For Each throws and this whole pass is skipped.
                    For Each Obj In FormCon.HScrollBar
                        If CList.IndexOf(Obj) <= -1 Then CList.Add(Obj)
                        Try
                            If Obj.Controls.Count = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.ColumnHeaders.Rows.Maximum = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.ColumnHeaders.Rows.Count = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.Rows.Count = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.Rows.Maximum = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.HScrollBar.Count = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.HScrollBar.Maximum = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.Host.Count = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.Host.Maximum = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                    Next
                Catch EX As Exception
                End Try

                Try
                    ' The Host pass is the last; what it adds completes CList for this form until
                    ' the next rebuild.
                    For Each Obj In FormCon.Host
                        If CList.IndexOf(Obj) <= -1 Then CList.Add(Obj)
                        Try
                            If Obj.Controls.Count = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.ColumnHeaders.Rows.Maximum = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.ColumnHeaders.Rows.Count = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.Rows.Count = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.Rows.Maximum = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.HScrollBar.Count = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.HScrollBar.Maximum = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            If Obj.Host.Count = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                        Try
                            ' Last probe of the last pass; a failure here only ends this probe
                            ' before the loop moves to the next Host element.
                            If Obj.Host.Maximum = 0 Then SetHeadersFromGroup(Obj)
                        Catch EX As Exception
                        End Try
                    Next
                Catch EX As Exception
                End Try
            Catch EX As Exception
            End Try
        End If
    End Sub
End Module
End Namespace
