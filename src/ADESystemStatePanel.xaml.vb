' Shows a collapsible panel of ADE events collected from each source's nodes, and lets the user
' open, locate or acknowledge each event. On Loaded and on each ModuleADE.DataChanged
' notification, OnDataChanged rebuilds the list and animates the panel's height open or closed.
' Unloaded removes the subscription. Each item's buttons carry its DataRow in Tag, which the click
' handlers use to write XML requests into a configured pick-up directory or to run the framework's
' select-in-tree command.
Imports ADECommon
Imports ISH
Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core
Imports ISH.XMLConfiguration
Imports ISH.XMLConfiguration.Extensions
Imports System.Windows

Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports Microsoft.Practices.Prism.Regions
Imports Unity

''' <summary>
''' Interaktionslogik für ADESystemStatePanel.xaml
''' </summary>
Partial Public Class ADESystemStatePanel
    Inherits UserControl

#Region "Dependency Properties"
    ''' <summary>
    ''' Boolean dependency property registered on this panel so XAML can bind to it; the wrapper
    ''' property only forwards to GetValue and SetValue.
    ''' </summary>
    Public Shared EventsAviableProperty As DependencyProperty = DependencyProperty.Register("EventsAviable", GetType(Boolean), GetType(ADESystemStatePanel))
    Public Property EventsAviable As Boolean
        Get
            Return GetValue(EventsAviableProperty)
        End Get
        Set(value As Boolean)
            Me.SetValue(EventsAviableProperty, value)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Set at the end of OnDataChanged to the time of the last query attempt, whether or not that
    ''' query failed.
    ''' </summary>
    Private m_LastQueryTime As DateTime = Now
    ''' <summary>
    ''' Length of both height animations; 3000 gives a three-second open or close.
    ''' </summary>
    Private m_FadeDuration As Integer = 3000  'Millisekunden

#Region "Construktor und Ereignisbehandlungsroutinen"

    ''' <summary>
    ''' Starts at zero height so the panel stays collapsed until a query finds events.
    ''' </summary>
    Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.Height = 0
    End Sub

    Private Sub ADESystemStatePanel_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Runs the query once at load, so events that exist before any change notification are
        ' shown; the handler ignores its arguments.
        OnDataChanged(Nothing, Nothing)

        AddHandler ModuleADE.DataChanged, AddressOf OnDataChanged
    End Sub

    ''' <summary>
    ''' Ends what Loaded subscribed, so a panel shown again queries once per change and a closed
    ''' one is released. The next Loaded subscribes again.
    ''' </summary>
    Private Sub ADESystemStatePanel_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        RemoveHandler ModuleADE.DataChanged, AddressOf OnDataChanged
    End Sub

#End Region

#Region "Event Handling"

    Private Sub OnDataChanged(sender As Object, e As System.Data.SqlClient.SqlNotificationEventArgs)
        Try

            Dim dtSources = ADECommon.DataInterface.GetSources
            Dim newEvents As New List(Of DataRow)

            For Each dr_Source As DataRow In dtSources.Rows
                Dim dt_Nodes As DataTable = ADECommon.DataInterface.GetNodes(CInt(dr_Source("SourceId")))
                For Each drNode In dt_Nodes.Rows
                    ' Only nodes with ValueType 1 and a non-null ValueInt of exactly 100000 count
                    ' as events.
                    If drNode("ValueType") = 1 AndAlso Not IsDBNull(drNode("ValueInt")) AndAlso drNode("ValueInt") = 100000 Then
                        'this is an Event of ADE
                        Dim drKlartext As DataRow() = dt_Nodes.Select("Name='" & drNode("Name").ToString().Replace("'", "''") & "_Klartext'")
                        If drKlartext IsNot Nothing AndAlso drKlartext.Length > 0 Then
                            ' Overwrites ValueString on the row itself with a line of the form '>
                            ' DisplayName text  dd.MM.yyyy HH:mm:ss  <'. An event without a
                            ' companion row is skipped.
                            drNode("ValueString") = ">  " & Trim(drNode("DisplayName")) & " " & Trim(drKlartext(0)("ValueString")) & "  " & CDate(drNode("ValueTime")).ToString("dd.MM.yyyy HH:mm:ss") & "  <"
                            newEvents.Add(drNode)
                        End If
                    End If
                Next
            Next

            ' Any event replaces the whole list and opens the panel to a height of 100; no events
            ' close it. Each animation starts from the current animated height.
            If newEvents.Count > 0 Then
                lstEvents.ItemsSource = newEvents
                FadeIn()
            Else
                FadeOut()
            End If

        Catch ex As Exception
            LogHandler.LogError(GetType(ADESystemStatePanel), "Error in analyse ADE Events.", ex)
        End Try
        m_LastQueryTime = Now
    End Sub

#End Region

#Region "Fading and Buttons"

    Private Sub FadeIn()
        Dim da As DoubleAnimation = New DoubleAnimation(100, New Duration(New TimeSpan(0, 0, 0, 0, m_FadeDuration)))

        BeginAnimation(HeightProperty, da)
    End Sub

    Private Sub FadeOut()
        Dim da As DoubleAnimation = New DoubleAnimation(0, New Duration(New TimeSpan(0, 0, 0, 0, m_FadeDuration)))


        BeginAnimation(HeightProperty, da)
    End Sub


    Private Sub cmdView_Click(sender As Object, e As RoutedEventArgs)
        ' If the pick-up directory from the property service does not exist, the handler only
        ' shows a message.
        Dim strDirPickUpPath As String = PropertyService.Get("RKVView.RemoteOpenPlan.PickUpPath")

        If IO.Directory.Exists(strDirPickUpPath) Then
            Dim strContentTemplate As String = ""
            strContentTemplate &= "<DP id='@id' hid='@hid'>" & vbCrLf
            strContentTemplate &= vbTab & "<Text value='@Text1' />" & vbCrLf
            strContentTemplate &= vbTab & "<DWF Name='@dwf' />" & vbCrLf
            strContentTemplate &= "</DP>"

            Dim dr As DataRow = CType(sender.Tag, DataRow)
            Dim dtAssignedHIDs As DataTable = ADECommon.DataInterface.GetAssignedHIDs(dr("SourceId"), dr("NodeId"))

            ' Only the first assigned HID and its first associated plan are used. If either is
            ' missing, nothing is written and no message appears.
            If dtAssignedHIDs IsNot Nothing AndAlso dtAssignedHIDs.Rows.Count > 0 Then
                Dim dtDRW As DataTable = DataElements.GetAssociatedPlans2HID(XMLProject.ActiveProject.DefaultDataSource, dtAssignedHIDs.Rows(0)("HID"))

                If dtDRW IsNot Nothing AndAlso dtDRW.Rows.Count > 0 Then
                    ' The event text is XML-escaped because it goes into an attribute value; the
                    ' id attribute is left empty.
                    Dim strText As String = Security.SecurityElement.Escape(dr("ValueString"))
                    Dim strNewXML As String
                    strNewXML = strContentTemplate.Replace("@id", "")
                    strNewXML = strNewXML.Replace("@hid", dtAssignedHIDs.Rows(0)("HID"))
                    strNewXML = strNewXML.Replace("@Text1", strText)
                    strNewXML = strNewXML.Replace("@dwf", dtDRW.Rows(0)("DWF_NAME"))
                    ' Overwrites any earlier rkv_import.xml, using the system default encoding.
                    IO.File.WriteAllText(IO.Path.Combine(strDirPickUpPath, "rkv_import.xml"), strNewXML, System.Text.Encoding.Default)
                End If
            End If
        Else
            MsgBox("Pfad " & strDirPickUpPath & " nicht vorhanden.", vbInformation)
        End If
    End Sub

    Private Sub cmdQuitt_Click(sender As Object, e As RoutedEventArgs)
        Dim lstEventData As List(Of DataRow) = CType(lstEvents.ItemsSource, List(Of DataRow))
        ' The source is a plain List, so the view must be refreshed by hand after the removal.
        lstEventData.Remove(CType(sender.Tag, DataRow))
        lstEvents.Items.Refresh()
        ' Acknowledging the last event collapses the panel and writes an empty reset.xml, if the
        ' pick-up directory exists.
        If lstEventData.Count = 0 Then
            FadeOut()

            Dim strDirPickUpPath As String = PropertyService.Get("RKVView.RemoteOpenPlan.PickUpPath")

            If IO.Directory.Exists(strDirPickUpPath) Then
                IO.File.WriteAllText(IO.Path.Combine(strDirPickUpPath, "reset.xml"), "", System.Text.Encoding.Default)
            End If
        End If
    End Sub

    Private Sub cmdViewInTree_Click(sender As Object, e As RoutedEventArgs)
        ' If no region manager is attached to this control, the click does nothing.
        Dim drmRegionManager As TORRANORRegionManager = CType(RegionManager.GetRegionManager(Me), TORRANORRegionManager)
        Dim dr As DataRow = CType(sender.Tag, DataRow)
        If drmRegionManager IsNot Nothing Then
            Dim dtAssignedHIDs As DataTable = ADECommon.DataInterface.GetAssignedHIDs(dr("SourceId"), dr("NodeId"))
            If dtAssignedHIDs IsNot Nothing AndAlso dtAssignedHIDs.Rows.Count > 0 Then
                ' The data source resolved from the container must be an ISHSqlServerDS for the
                ' cast to succeed; the first assigned HID selects the element.
                Dim peFunction As PIDXEntry = DataElements.SelectElement(CType(drmRegionManager.AppSpace.UnityContainer.Resolve(Of ISHDataSource)(), ISHSqlServerDS), New HID(CStr(dtAssignedHIDs.Rows(0)("HID"))), "")
                drmRegionManager.AppSpace.GetCommand("TORRANOR_SelectInObjectTree").Execute(New SingleEntryCommandParameter(peFunction.HID, peFunction.GUID, peFunction))
            Else
                MsgBox("Zu diesem Element gibt es leider noch keine Zuweisung.", vbInformation)
            End If
        End If
    End Sub

#End Region

End Class
