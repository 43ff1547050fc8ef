' Hosts a view model resolved from the Unity container of the nearest TORRANOR region manager, and
' gives it the four dependency property values as its setup. The values are copied once, on the
' first Loaded that finds a region manager, so later changes to them do not reach the view model.
' After that, each DataContext change goes to the view model's SelectedElementChanged, and the
' control is disabled while that call runs.
Imports System.Windows
Imports System.Windows.Controls
Imports TORRANOR.Framework.Core
Imports Unity

Partial Public Class CustomADEField
  Inherits UserControl

  Public Shared Property FieldNameProperty As DependencyProperty = DependencyProperty.Register("FieldName", GetType(String), GetType(CustomADEField))
  Public Property FieldName() As String
    Get
      Return CStr(GetValue(FieldNameProperty))
    End Get
    Set(ByVal Value As String)
      SetValue(FieldNameProperty, Value)
    End Set
  End Property

  ''' <summary>
  ''' Defaults to True; the other three properties keep their type's default, Nothing or 0, until
  ''' they are set.
  ''' </summary>
  Public Shared Property ShowFieldNameLabelProperty As DependencyProperty = DependencyProperty.Register("ShowFieldNameLabel", GetType(Boolean), GetType(CustomADEField), New PropertyMetadata(True))
  Public Property ShowFieldNameLabel() As Boolean
    Get
      Return CBool(GetValue(ShowFieldNameLabelProperty))
    End Get
    Set(ByVal Value As Boolean)
      SetValue(ShowFieldNameLabelProperty, Value)
    End Set
  End Property

  Public Shared Property LogValueTypeProperty As DependencyProperty = DependencyProperty.Register("LogValueType", GetType(Integer), GetType(CustomADEField))
  Public Property LogValueType() As Integer
    Get
      Return CInt(GetValue(LogValueTypeProperty))
    End Get
    Set(ByVal Value As Integer)
      SetValue(LogValueTypeProperty, Value)
    End Set
  End Property

  Public Shared Property UnitIDProperty As DependencyProperty = DependencyProperty.Register("UnitID", GetType(Integer), GetType(CustomADEField))
  Public Property UnitID() As Integer
    Get
      Return CInt(GetValue(UnitIDProperty))
    End Get
    Set(ByVal Value As Integer)
      SetValue(UnitIDProperty, Value)
    End Set
  End Property

  ''' <summary>
  ''' Stays Nothing until a Loaded event finds a region manager; both handlers test it to tell
  ''' whether setup has happened.
  ''' </summary>
  Private m_ViewModel As CustomADEFieldViewModel

  Public Sub New()

    ' Dieser Aufruf ist für den Designer erforderlich.
    InitializeComponent()

    ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

  End Sub

  Private Async Sub CustomADEField_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
    ' Loaded can fire again when the control is re-added to the visual tree, and this guard keeps
    ' a single view model.
    If m_ViewModel Is Nothing Then
      Dim regManager As TORRANORRegionManager = DirectCast(TORRANORRegionManager.FindRegionManager(Me), TORRANORRegionManager)
      ' Without one the control stays empty until a later Loaded finds one.
      If regManager Is Nothing Then Return
      m_ViewModel = regManager.AppSpace.UnityContainer.Resolve(Of CustomADEFieldViewModel)()

      m_ViewModel.FieldName = Me.FieldName
      m_ViewModel.ValueType = Me.LogValueType
      m_ViewModel.UnitID = Me.UnitID
      m_ViewModel.ShowFieldNameLabel = Me.ShowFieldNameLabel

      Me.grdMain.DataContext = m_ViewModel

      ' Any DataContext change before this point was skipped by the other handler, so the current
      ' context is sent here.
      Await m_ViewModel.SelectedElementChanged(Me.DataContext)
    End If
  End Sub

  Private Async Sub CustomADEField_DataContextChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
    ' Also runs before the view model exists, where it only disables and then re-enables the
    ' control.
    Me.IsEnabled = False
    If Not m_ViewModel Is Nothing Then
      Await m_ViewModel.SelectedElementChanged(Me.DataContext)
    End If
    Me.IsEnabled = True
  End Sub

End Class
