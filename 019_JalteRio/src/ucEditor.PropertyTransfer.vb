' Pushes a changed property value from a source plugin to the plugin properties connected to it.
' SetPropertyValue takes the connection indexes for the source Guid, reads the source and
' destination values by reflection, converts the source value to the destination's type and writes
' it back. The conversion is an ordered chain of type-pair rules, with string round-trips through
' TypeToString and StringToType as the general route. Writes go through the shared cPropCache, can
' be timed per connection, and can be reported through RaiseMonitor, which posts onMonitorValue
' onto the control's UI thread. Failures are reported through OnError per connection, and the loop
' goes on to the next connection.
Imports System.ComponentModel
Imports System.Reflection
Imports JalteRio.PM.Base
Imports JalteRio.Editor.UndoRedo
Imports JalteRio.modPM
Imports JalteRio.TB.Math
Imports JalteRio.TB.Controls

Partial Public Class ucEditor
    Inherits System.Windows.Forms.UserControl

#Region "Events"
#End Region

#Region "Editor"
    'Verbindungen (Threadproof)
    '"Connection finder"
    'Brauchen wir neu:

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Public Sub SetPropertyValue(ClassGuid As String, ClassName As String, PropName As String, DoConnect As Boolean)
        ' While paused, the call is dropped only when _PauseStart lies later than the current
        ' time; otherwise processing goes on as normal.
        If _Pause AndAlso DateTime.Now.Subtract(_PauseStart).TotalSeconds < 0 Then
            Return
        End If
        'Suche nach Property
        Dim PPs As clsPaintPlugin 'PaintPlugins
        Dim PPe As clsPaintPlugin
        Dim val1 As Object = Nothing
        Dim val2 As Object = Nothing
        Dim val3 As Object = Nothing
        ' One stopwatch is shared by all connections in this call; it is restarted before each
        ' destination write, so each measurement covers only that write.
        Dim swHandlingTime As New Stopwatch
        Dim iLastIndex As Integer = 0
        ' The finder's indexes point into _LConnections, and each is read against the list as it
        ' is at that moment.
        Dim lIndexes As List(Of Integer) = cFindConnection.GetPropertyConnectionIndexesByGuid(ClassGuid, _LConnections)
        For i As Integer = 0 To lIndexes.Count - 1
            iLastIndex = lIndexes(i)
            ' An index at or past the current count is skipped instead of throwing, which covers a
            ' list that has shrunk since the indexes were taken.
            If iLastIndex >= _LConnections.Count Then Continue For
            Dim Con As Editor.PropertyConnection = _LConnections(iLastIndex)
            If Con.PaintPluginFrom IsNot Nothing AndAlso Con.PaintPluginFrom.Plugin IsNot Nothing Then
                Try
                    ' The Guid is checked again here, so only connections whose source plugin
                    ' really has this Guid are processed, whatever the finder returned.
                    If Con.PaintPluginFrom.Plugin.Guid = ClassGuid Then
                        'OK Klasse gefunden:
                        'Eigenschaft?
                        If Not String.IsNullOrEmpty(PropName) AndAlso Con.PaintPluginFrom_SelectedPublicProperty = PropName Then
                            'Change values:
                            PPs = Con.PaintPluginFrom
                            PPe = Con.PaintPluginTo
                            ' Both ends and their plugins must exist before reflection can be
                            ' used; a half-built connection is skipped silently.
                            If PPs Is Nothing OrElse PPe Is Nothing Then Continue For
                            If PPs.Plugin Is Nothing OrElse PPe.Plugin Is Nothing Then Continue For
                            Try
                                ' GetProperty returns Nothing for an unknown name, so a wrong name
                                ' ends up as an exception here rather than as a Nothing value.
                                val1 = PPs.Plugin.GetType.GetProperty(Con.PaintPluginFrom_SelectedPublicProperty).GetValue(PPs.Plugin, Nothing)
                            Catch ex As Exception
                                Debug.WriteLine("Error in ucEditor:SetPropertyValue: (Perhaps the property name is wrong?) " & ex.Message & vbNewLine & _
                                                "Con.PaintPluginFrom_SelectedPublicProperty: " & Con.PaintPluginFrom_SelectedPublicProperty)
                                RaiseEvent OnError(Me, New Exception("Error in ucEditor:SetPropertyValue: (Perhaps the property name is wrong?) " & ex.Message & vbNewLine & _
                                                "Con.PaintPluginFrom_SelectedPublicProperty: " & Con.PaintPluginFrom_SelectedPublicProperty))
                                Try
                                    ' Kept in its own Try so that a failure while building this
                                    ' second message cannot leave the handler before the property
                                    ' name is cleared.
                                    RaiseEvent OnError(Me, New Exception("Con.PaintPluginFrom: " & Con.PaintPluginFrom.Title & ", > Con.PaintPluginTo.Title: " & Con.PaintPluginTo.Title))
                                Catch ex2 As Exception
                                End Try
                                ' Clearing the source name means a non-empty PropName can never
                                ' match this connection again, so a broken connection stops
                                ' producing errors on later calls.
                                Con.PaintPluginFrom_SelectedPublicProperty = ""
                                Continue For
                            End Try
                            Try
                                ' val2 is the destination's current value. It serves only as a
                                ' type sample for the conversion below, and its contents are never
                                ' copied.
                                val2 = PPe.Plugin.GetType.GetProperty(Con.PaintPluginTo_SelectedPublicProperty).GetValue(PPe.Plugin, Nothing)
                            Catch ex As Exception
                                Debug.WriteLine("Error in ucEditor:SetPropertyValue: (Perhaps the property name is wrong?) " & ex.Message & vbNewLine & _
                                                "Con.PaintPluginTo_SelectedPublicProperty: " & Con.PaintPluginTo_SelectedPublicProperty)
                                RaiseEvent OnError(Me, New Exception("Error in ucEditor:SetPropertyValue: (Perhaps the property name is wrong?) " & ex.Message & vbNewLine & _
                                                "Con.PaintPluginTo_SelectedPublicProperty: " & Con.PaintPluginTo_SelectedPublicProperty))
                                Try
                                    RaiseEvent OnError(Me, New Exception("Con.PaintPluginFrom: " & Con.PaintPluginFrom.Title & ", > Con.PaintPluginTo.Title: " & Con.PaintPluginTo.Title))
                                Catch ex2 As Exception
                                End Try
                                ' Unlike a source failure, this does not skip the connection: the
                                ' name is cleared and processing goes on with whatever val2 holds.
                                Con.PaintPluginTo_SelectedPublicProperty = ""
                            End Try
                            ' When DoConnect is False no conversion is tried, and val3 starts as
                            ' Nothing. It can still be filled by the numeric fallback further
                            ' down.
                            If DoConnect Then
                                'Ausgabewerterstellung:
                                If val2 IsNot Nothing Then
                                    'if Enum then extract int value first.
                                    If val2.GetType.IsEnum Then
                                        Try
                                            ' An enum destination receives its underlying numeric
                                            ' type. For example, a Double 2.0 heading for an
                                            ' Integer-based enum becomes the Integer 2 before the
                                            ' rules below run.
                                            val1 = Convert.ChangeType(val1, [Enum].GetUnderlyingType(val2.GetType))
                                        Catch ex As Exception
                                            RaiseEvent OnError(Me, New Exception("Error in ucEditor:SetPropertyValue (TypeConverter): " & ex.Message))
                                        End Try
                                    End If
                                    ' The branches are tested in order and the first match wins.
                                    ' For example, any source headed for a Boolean goes through
                                    ' BooleanConverter, and a Boolean source headed for any other
                                    ' type goes through a string round-trip.
                                    Try
                                        'Special types:
                                        If TypeOf val2 Is Boolean Then
                                            val3 = MAINInterface.TB.Math.modMath.BooleanConverter(val1)
                                        ElseIf TypeOf val1 Is Boolean Then
                                            val3 = StringToType(TypeToString(val1), val2)
                                        ElseIf TypeOf val2 Is Single And TypeOf val1 Is Double Then
                                            val3 = Convert.ToSingle(val1)
                                        ElseIf TypeOf val2 Is Double And TypeOf val1 Is Single Then
                                            val3 = Convert.ToDouble(val1)
                                        ElseIf TypeOf val2 Is Size And TypeOf val1 Is Single Then
                                            ' The Single is rounded to whole-number text. Its last
                                            ' four digits become Height and the digits before them
                                            ' become Width. For example, 1200345 gives "1200345",
                                            ' which becomes Size(120, 345).
                                            Dim textX As String = CType(val1, Single).ToString("0")
                                            If textX.Length > 4 Then
                                                val3 = New Size(CInt(textX.Substring(0, textX.Length - 4)), CInt(textX.Substring(textX.Length - 4)))
                                            Else
                                                ' Text of four characters or fewer all goes to
                                                ' Width. For example, 345 becomes Size(345, 0).
                                                val3 = New Size(CInt(textX), 0)
                                            End If
                                        ElseIf TypeOf val2 Is Point And TypeOf val1 Is PointF Then
                                            ' Empty instances such as Point.Empty only tell
                                            ' StringToType which type to produce; the text from
                                            ' TypeToString carries the value.
                                            val3 = StringToType(TypeToString(val1), Point.Empty)
                                        ElseIf TypeOf val2 Is PointF And TypeOf val1 Is Point Then
                                            val3 = StringToType(TypeToString(val1), PointF.Empty)
                                        ElseIf TypeOf val2 Is Size And TypeOf val1 Is SizeF Then
                                            val3 = StringToType(TypeToString(val1), Size.Empty)
                                        ElseIf TypeOf val2 Is SizeF And TypeOf val1 Is Size Then
                                            val3 = StringToType(TypeToString(val1), SizeF.Empty)
                                        ElseIf TypeOf val2 Is Rectangle And TypeOf val1 Is RectangleF Then
                                            val3 = StringToType(TypeToString(val1), Rectangle.Empty)
                                        ElseIf TypeOf val2 Is SizeF And TypeOf val1 Is RectangleF Then
                                            ' Only the rectangle's size is taken and its location
                                            ' is dropped. For example, RectangleF(5, 5, 10.5, 20)
                                            ' gives SizeF(10.5, 20).
                                            val3 = New SizeF(CType(val1, RectangleF).Width, CType(val1, RectangleF).Height)
                                        ElseIf TypeOf val2 Is Size And TypeOf val1 Is RectangleF Then
                                            ' CInt rounds half to even, so a width of 2.5 becomes
                                            ' 2 and 3.5 becomes 4.
                                            val3 = New Size(CInt(CType(val1, RectangleF).Width), CInt(CType(val1, RectangleF).Height))
                                        ElseIf TypeOf val2 Is Integer And TypeOf val1 Is Single Then
                                            val3 = StringToType(TypeToString(val1), 0)
                                        ElseIf TypeOf val2 Is TB.SystemMain.Language.ILanguage And TypeOf val1 Is String Then
                                            val3 = New TB.SystemMain.Language.clsLanguage2011(CStr(val1))
                                        ElseIf TypeOf val2 Is RectangleF And TypeOf val1 Is Drawing2D.GraphicsPath Then
                                            val3 = CType(val1, Drawing2D.GraphicsPath).GetBounds()
                                        ElseIf TypeOf val2 Is Drawing2D.GraphicsPath And TypeOf val1 Is Single Then
                                            ' Any Single sent to a GraphicsPath yields a new empty
                                            ' path, whatever the number is.
                                            val3 = New Drawing2D.GraphicsPath()
                                        ElseIf TypeOf val1 Is String And Not TypeOf val2 Is String Then
                                            'Versuche mit ConvertBack:
                                            Try
                                                ' If the text cannot be converted to the destination
                                                ' type, the raw string is passed on and the write
                                                ' below decides whether it is accepted.
                                                val3 = StringToType(TypeToString(val1), val2.GetType)
                                            Catch ex As Exception
                                                val3 = val1
                                            End Try
                                        ElseIf TypeOf val2 Is String AndAlso
                                            Not (TypeOf val1 Is String AndAlso String.IsNullOrEmpty(CStr(val1))) AndAlso
                                            IsNumeric(val1) Then
                                            ' Numbers are turned into text for String
                                            ' destinations. For example, Integer 42 becomes "42".
                                            val3 = val1.ToString()
                                        Else
                                            'Ganz normal versuchen:
                                            val3 = val1
                                        End If
                                    Catch ex As Exception
                                        ' A failed conversion leaves val3 as Nothing, which lets
                                        ' the numeric fallback below try once more.
                                        val3 = Nothing
                                    End Try
                                Else
                                    ' With no destination value there is no type to aim for, so
                                    ' the source value is written unchanged.
                                    val3 = val1
                                End If
                            Else
                                val3 = Nothing
                            End If
                            ' This runs even when DoConnect is False: a numeric source with a
                            ' known destination type is converted through a string round-trip. If
                            ' that conversion throws, the error goes to the outer handler for this
                            ' connection.
                            If val3 Is Nothing Then
                                If IsNumeric(val1) AndAlso val2 IsNot Nothing Then
                                    val3 = val1
                                    val3 = StringToType(TypeToString(val1), val2.GetType)
                                End If
                            End If
                            'Change Destination-Property with value...
                            Try
                                If _MeasurePropertyProcessingTime Then swHandlingTime.Restart()
                                Dim oPlugin As Object = PPe.Plugin
                                Dim tpPlugin As Type = oPlugin.GetType
                                Dim piTo As PropertyInfo = tpPlugin.GetProperty(Con.PaintPluginTo_SelectedPublicProperty)
                                ' The key combines the plugin instance and the destination
                                ' property, so each pair of plugin and property has one cache
                                ' entry.
                                Dim sKey As String = cPropCache.GetKey(oPlugin, piTo)
                                Dim cItem As CacheItem = cPropCache.GetItem(sKey)
                                ' On the first write the entry is created and the freshly
                                ' looked-up PropertyInfo is used. Later writes reuse the cached
                                ' PtToProperty.
                                If cItem Is Nothing Then
                                    cPropCache.Add(sKey, oPlugin, tpPlugin, piTo)
                                    piTo.SetValue(oPlugin, val3, Nothing)
                                    ' The monitor is raised only after SetValue has returned, so a
                                    ' write that throws is never reported as a value.
                                    If UseMonitorProperty Then
                                        RaiseMonitor(Con, val3)
                                    End If
                                Else
                                    cItem.PtToProperty.SetValue(oPlugin, val3, Nothing)
                                    If UseMonitorProperty Then
                                        RaiseMonitor(Con, val3)
                                    End If
                                End If

                                If _MeasurePropertyProcessingTime Then
                                    swHandlingTime.Stop()
                                    ' The timing is stored only when the milliseconds differ from
                                    ' the last stored value, and the index records the order in
                                    ' which those changes happened.
                                    If swHandlingTime.ElapsedMilliseconds <> Con.ProcessingInfo.Processing Then
                                        Con.ProcessingInfo.Processing = CInt(swHandlingTime.ElapsedMilliseconds)
                                        Con.ProcessingInfo.ProcessingIndex = _MeasureConnectionHandlingIndex
                                        _MeasureConnectionHandlingIndex += 1
                                        ' The counter stays between 0 and 32767: once it is
                                        ' incremented from 32767 to 32768 it goes back to 0.
                                        If _MeasureConnectionHandlingIndex > 32767 Then _MeasureConnectionHandlingIndex = 0
                                    End If
                                End If
                            Catch exIOE As InvalidOperationException
                                ' Reports the runtime type of the rejected value, or "Nothing", to
                                ' help trace type mismatches. RaiseMonitor's BeginInvoke can also
                                ' end up here if the control has no window handle yet.
                                RaiseEvent OnError(Me, New Exception("Error in ucEditor:SetPropertyValue[674]: (System.InvalidOperationException) - TYPE: " & If(val3 Is Nothing, "Nothing", val3.GetType.ToString) & " - MSG: " & exIOE.Message))
                            Catch ex As Exception
                                RaiseEvent OnError(Me, New Exception("Error in ucEditor:SetPropertyValue[877]: " & ex.Message))
                            End Try
                        End If
                    End If
                Catch ex As Exception
                    ' This catch is per connection, so a failure here skips only the current
                    ' connection and the loop continues.
                    Debug.WriteLine("Error in ucEditor:SetPropertyValue: (Perhaps the property and GUID is empty?) " & ex.Message)
                    RaiseEvent OnError(Me, New Exception("Error in ucEditor:SetPropertyValue: (Perhaps the property and GUID is empty?) " & ex.Message))
                End Try
            End If
        Next
    End Sub

    Private Sub RaiseMonitor(Con As Editor.PropertyConnection, Value As Object)
        ' BeginInvoke returns at once and runs the lambda later on the control's UI thread. Value
        ' is captured now, but Con's titles and property names are read when the lambda runs.
        BeginInvoke(Sub()
                        RaiseEvent onMonitorValue(Me, _
                                                  Con.PaintPluginFrom.Plugin.Guid, _
                                                  Con.PaintPluginFrom_SelectedPublicProperty, _
                                                  Con.PaintPluginFrom.ShowTitle, _
                                                  Con.PaintPluginFrom.Title, _
                                                  Con.PaintPluginTo.Plugin.Guid, _
                                                  Con.PaintPluginTo_SelectedPublicProperty, _
                                                  Con.PaintPluginTo.ShowTitle, _
                                                  Con.PaintPluginTo.Title, _
                                                  Value)
                    End Sub)
    End Sub
#End Region

    'UserControl überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes sure the base Dispose still runs even if disposing the components
        ' throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.

End Class
