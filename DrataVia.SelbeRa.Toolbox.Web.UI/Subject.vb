Imports DrataVia.Objects
Imports System.Web
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.SelbeRa.Toolbox.Entity
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.Library

''' <summary>
''' Subject Control for .Net
''' </summary>
''' <remarks>
''' Subject is the controller class between the facade and the controls of the Observer pattern.
''' It also implements part of Project Manager pattern, receiving the Value Object from database,
''' populate the Data Source Properties on the Value Object and persist it back on the Facade
''' </remarks>
<ToolboxData("<SelbeRa:Subject runat=""server""></SelbeRa:Subject>")> _
Public Class Subject
    Inherits Control
    Implements INamingContainer

    ' Delegate declarations for custom events
    Public Delegate Sub OnBeforeSaveEventHandler(ByVal sender As Object, _
                            ByVal e As SubjectVOEventArgs)

    ''' <summary>
    ''' This is raised by Save after the facade has persisted the value object. Handlers receive
    ''' the same args instance that was passed to OnBeforeSave.
    ''' </summary>
    Public Delegate Sub OnSavingEventHandler(ByVal sender As Object, _
                            ByVal e As SubjectVOEventArgs)

    Public Delegate Sub OnAfterSaveEventHandler(ByVal sender As Object, _
                            ByVal e As SubjectVOEventArgs)

    ''' <summary>
    ''' This is raised once per top-level Notify call, after the value object is reloaded and
    ''' before any control is updated.
    ''' </summary>
    Public Delegate Sub OnNotifyEventHandler(ByVal sender As Object, _
                            ByVal e As SubjectVOEventArgs)

#Region "Declarations"
    'Variables to store the control state
    Private objControlBuilder As IControlBuilder
    Private objValueObject As IValueObject
    Private objFacade As IFacade

    'Custom events
    Public Event OnBeforeSave As OnBeforeSaveEventHandler

    Public Event OnSaving As OnSavingEventHandler

    Public Event OnAfterSave As OnAfterSaveEventHandler

    Public Event OnNotify As OnNotifyEventHandler

#End Region

#Region "Properties"

    'Facade property
    ''' <summary>
    ''' Stores the Facade for the Subject
    ''' </summary>
    ''' <value>IFacade</value>
    ''' <returns>IFacade</returns>
    <Category("Data")> _
    Public Property Facade() As IFacade
        Get
            Return objFacade
        End Get
        Set(ByVal value As IFacade)
            objFacade = value
        End Set
    End Property

    Private Shared Function CreateInstance(ByVal objType As System.Type) As Object
    End Function


    'Value Object property
    ''' <summary>
    ''' Value Object property. In the first time the property is accessed, the Value Object is cloned
    ''' from the Facade
    ''' </summary>
    ''' <value>DrataVia.SelbeRa.Toolbox.Entity.IValueObject</value>
    ''' <returns>DrataVia.SelbeRa.Toolbox.Entity.IValueObject</returns>
    Public Property ValueObject() As IValueObject
        Get
            'Clone the Value Object
            If Not (objFacade Is Nothing) Then
                ' The first read with a facade set clones the adapter's value object. Without
                ' a facade, the stored value, possibly Nothing, is returned unchanged.
                If objValueObject Is Nothing Then
                    objValueObject = objFacade.CloneValueObject()
                End If
            End If
            Return objValueObject
        End Get

        Set(ByVal value As IValueObject)
            objValueObject = value
        End Set
    End Property
#End Region

#Region "Initialize"

    'Initialization of the Subject
    ''' <summary>
    ''' Method to obtain from the facade, a value if the this.ValueObject parameters are filled.
    ''' </summary>
    Public Sub InitializaValueObject()
        ' Facade must be set. The current value object is passed as the key source and
        ' replaced by whatever GetByPK returns.
        ValueObject = objFacade.GetByPK(ValueObject)
    End Sub

    'Notify method
    ''' <summary>
    ''' Method responsible for refreshing the state of the controls according to valueobject, filling
    ''' information on DB or creating a new valueobject with the default values.
    ''' In this last case, the information will only be added with the GetByPK method.
    ''' If the ControlsList is empty, it will first assure the ValueObject retrieved by PK with the 
    ''' facade, setting the this.ControlsList to the parent collection of controls.
    ''' Then it will call the Update method of each control on the Observers list when the data source 
    ''' property is mapped. On the first use, the control values will be read from the database, 
    ''' otherwise, it is refreshing the states.
    ''' </summary>
    '''<remarks>
    ''' Tipicamente devem ocorrer em 3 momentos: 
    ''' 1. Processar os defaults e inicializar ValueObject VO default 
    ''' 2. Receber um VO do RF e notificar dados adequadamente nos componentes 
    ''' 3. GetData e notify de um componente que está ligado - esses devem acontecer apenas durante RF
    ''' </remarks>
    Public Sub Notify(Optional ByVal ControlList As System.Web.UI.ControlCollection = Nothing,
                      Optional ByVal fControl As FormsControl = Nothing)
        ' A call with no ControlList is the top-level call. Only that call reloads from the
        ' facade, starts at the parent's controls and raises OnNotify; the recursive calls
        ' below do none of these. Parent and Facade must be set.
        Dim intCount As Integer
        Dim ValueDB As Object
        Dim objControl As IObserver

        'Get the ValueObject
        If ControlList Is Nothing Then
            'Load Value Object from Facade
            ValueObject = objFacade.GetByPK(ValueObject)

            'Clone entire control list, in case the parameter is not filled in first call
            ControlList = Parent.Controls

            'Trigger Subject OnNotify event
            RaiseEvent OnNotify(Me, GetEventArgs)
        End If

        ' This list is local to each call, so dependents are collected and refreshed per
        ' collection level. An ID is added only once, even if it appears again at that level.
        Dim linkableControlIDs As New List(Of String)

        'Only update the control state with a valid Value Object
        If Not ValueObject.IsEmpty Then
            'For each control in control list.
            For intCount = 0 To ControlList.Count - 1

                'If control implements the observer pattern (IObserver)
                If ControlList(intCount).GetType().GetInterface("IObserver") IsNot Nothing Then
                    ' Controls that are not observers are still descended into below.
                    objControl = DirectCast(ControlList(intCount), IObserver)

                    'Populate the control with values only if has mapped field, value Object is valid,
                    'DataSource Property is mapped to a real property of value Object  
                    'and control is visible (not human blocked)
                    If Not String.IsNullOrWhiteSpace(objControl.DataSourceProperty) AndAlso
                        Trim(objControl.DataSourceProperty) <> "valempty" AndAlso
                        ValueObject.GetType.GetProperty(objControl.DataSourceProperty) IsNot Nothing Then
                        'Load control values
                        ValueDB = ValueObject.GetType.GetProperty(objControl.DataSourceProperty).GetValue(ValueObject, Nothing)

                        'Decrypt value if is sensitive
                        Dim voField = DirectCast(ValueObject, DrataVia.SelbeRa.Toolbox.Entity.ValueObject)

                        ' The value object must derive from Entity.ValueObject, or the cast
                        ' above throws. Only properties listed in SensibleFields are
                        ' candidates for decryption.
                        If voField.SensibleFields IsNot Nothing AndAlso voField.SensibleFields.Contains(objControl.DataSourceProperty) Then
                            ' Only values carrying the marker prefix are decrypted; a
                            ' sensitive value stored without it reaches the control as it is.
                            If ValueDB IsNot Nothing AndAlso ValueDB.ToString.StartsWith("!@9!") Then
                                Try
                                    ValueDB = Encryption.Decrypt(ValueDB.ToString())
                                Catch ex As Exception
                                    ' A value that fails to decrypt is logged and shown as
                                    ' empty. The ciphertext never reaches the control, and the
                                    ' rest of the form still loads.
                                    Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Load form control value", ex.ToString, Monitoring.EventCodes.UnknownError, Nothing)
                                    ValueDB = String.Empty
                                End Try
                            End If
                        End If

                        'Call update passing the loaded value
                        objControl.Update(ValueDB, True)

                        ' This only applies when a FormsControl is passed. Updated controls
                        ' that have dependents are refreshed after the loop, so the dependents
                        ' see every value set at this level.
                        If fControl IsNot Nothing AndAlso fControl.HasDependents(ControlList(intCount).ID) AndAlso Not linkableControlIDs.Contains(ControlList(intCount).ID) Then
                            linkableControlIDs.Add(ControlList(intCount).ID)
                        End If

                    End If
                End If

                'Recursion for each child control collection 
                If ControlList(intCount).Controls.Count > 0 Then
                    ' fControl is passed down so controls inside nested containers also
                    ' register their dependents.
                    Me.Notify(ControlList(intCount).Controls, fControl)
                End If
            Next

            For Each id As String In linkableControlIDs
                fControl.UpdateDependentDataSources(id)
            Next
        End If

    End Sub

    Private Function GetEventArgs() As SubjectVOEventArgs
        Dim e As New SubjectVOEventArgs

        ' The args hold the value object referenced at this moment. Save reassigns ValueObject
        ' afterwards, so OnSaving and OnAfterSave handlers see the instance passed to the
        ' facade, not the one it returned.
        e.ValueObject = ValueObject

        Return e
    End Function

#End Region

#Region "Save"
    'Form validation with a mapped data source property must have a valid value to save.
    ''' <summary>
    ''' Indicates if form is validated (default is True). Is flagged to false,
    ''' when one of the observed controls has a null value.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    Public Property IsFormValidated() As Boolean
        Get
            ' This defaults to True when nothing was stored. The flag lives in ViewState, so
            ' it survives postbacks until Save resets it.
            If ViewState.Item("IsFormValidated") Is Nothing Then
                Return True
            Else
                Return ViewState.Item("IsFormValidated")
            End If
        End Get
        Set(ByVal value As Boolean)
            ViewState.Item("IsFormValidated") = value
        End Set
    End Property

    'Method to populate the Data source property of the Value Object with the control state.
    ''' <summary>
    ''' Method to populate the Data source property of the Value Object with the control state.
    ''' If a value is not informed, it will use the parent collection of controls.
    ''' It is called by the Save method.
    ''' </summary>
    ''' <param name="ControlList">ControlCollection</param>
    Private Sub PopulateValueObject(Optional ByVal ControlList As System.Web.UI.ControlCollection = Nothing)
        Dim intCount As Integer
        Dim objControl As IObserver

        'Get the ValueObject
        If ControlList Is Nothing Then
            ' The walk starts at the parent's controls, so it covers the Subject's siblings
            ' and all their descendants.
            ControlList = Me.Parent.Controls
        End If

        'For each control in control list.
        For intCount = 0 To ControlList.Count - 1

            'If control implements the observer pattern (IObserver) and its state 
            'is changed on process (ViewState).
            If ControlList(intCount).GetType().GetInterface("IObserver") IsNot Nothing Then
                objControl = DirectCast(ControlList(intCount), IObserver)

                'Populate Value Object  only if has mapped field and value object property is valid.
                If Trim(objControl.DataSourceProperty) <> "" AndAlso
                    ValueObject.GetType.GetProperty(objControl.DataSourceProperty) IsNot Nothing Then

                    'Make sure the value if not null
                    If objControl.GetControlValue() Is Nothing Then

                        'Set the default value in case of null of this syspes and mark the value as invalid.
                        If objControl.GetType Is GetType(CheckBoxList) OrElse
                            objControl.GetType Is GetType(RadioButtonList) OrElse
                            objControl.GetType Is GetType(DropDownList) Then
                            ' The type match is exact. A null value from these list types is
                            ' stored as an empty string and does not invalidate the form;
                            ' subclasses fall to the invalid branch.
                            ValueObject.SetProperty(objControl.DataSourceProperty, "")
                        Else
                            ' The flag is only ever cleared here. The loop continues, so later
                            ' properties are still populated, and Save checks the flag
                            ' afterwards.
                            IsFormValidated = False
                        End If
                    Else
                        'populate the property with the control value.
                        ValueObject.SetProperty(objControl.DataSourceProperty, objControl.GetControlValue())
                    End If
                End If
            End If
            'If control contains child controls, recursion.
            If ControlList(intCount).Controls.Count > 0 Then
                Me.PopulateValueObject(ControlList(intCount).Controls)
            End If
        Next

    End Sub

    'Save method
    ''' <summary>
    ''' Method responsible to persist the actual valueobject state into the targed 
    ''' persistence mechanism (DB, file, etc)
    ''' First Populate the ValueObject properties, I there is no problem in data
    ''' binding, call the Facade Save() method.
    ''' </summary>
    Public Sub Save(ByVal raiseEvents As Boolean)

        'Declarations
        Dim objArgs As SubjectVOEventArgs

        'Set the default save state as true.
        IsFormValidated = True

        Trace.Write("Save", "start save")

        'Populate the Value Object with the control state.
        PopulateValueObject()

        'Only a validated form is saved.
        If IsFormValidated Then
            'Pre save process
            Trace.Write("Save", "IsFormValidated")

            ' The args are created after PopulateValueObject, so OnBeforeSave handlers see the
            ' entered values. Setting Cancel there skips the facade call and OnSaving.
            objArgs = GetEventArgs()
            RaiseEvent OnBeforeSave(Me, objArgs)
            Trace.Write("Save", $"objArgs.Cancel = {objArgs.Cancel}")

            'If save was not cancelled
            If objArgs.Cancel = False Then

                Trace.Write("Save", "before save")

                'Save with the facade
                ValueObject = objFacade.Save(ValueObject)

                RaiseEvent OnSaving(Me, objArgs)

                Trace.Write("Save", "after save")
            End If

            'Post save process
            If raiseEvents Then
                ' This is raised even when OnBeforeSave cancelled, but never when validation
                ' failed.
                RaiseEvent OnAfterSave(Me, objArgs)
            End If
        End If
    End Sub

    Public Sub Save()
        Me.Save(True)
    End Sub

#End Region

#Region "Events"
    Private Sub Subject_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Clone the Value Object
        If Not (objFacade Is Nothing) Then
            ' With a facade set, the getter already creates the value object on first access,
            ' so this guarantees one exists from Load onwards.
            If ValueObject Is Nothing Then
                ValueObject = objFacade.CloneValueObject()
            End If
        End If

    End Sub
#End Region

#Region "Helper functions - Decimal"
    Private Shared Function GetPrimitive(ByVal objType As System.Type) As Object

        ' Guid is checked before the TypeCode switch because its TypeCode is Object. It yields
        ' a fresh random Guid rather than Guid.Empty.
        If objType Is GetType(Guid) Then
            Return Guid.NewGuid
        End If

        ' Other types yield their default value, and String yields an empty string. Types not
        ' listed, including Object and DBNull, yield Nothing.
        Select Case Type.GetTypeCode(objType)

            Case TypeCode.String
                Return New [String]("".ToCharArray)

            Case TypeCode.Int64
                Dim objValue As Int64
                Return objValue

            Case TypeCode.DateTime
                Dim objValue As New Date
                Return objValue

            Case TypeCode.Boolean
                Dim objValue As Boolean
                Return objValue

            Case TypeCode.Int16
                Dim objValue As Int16
                Return objValue

            Case TypeCode.Int32
                Dim objValue As Int32
                Return objValue

            Case TypeCode.Decimal
                Dim objValue As Decimal
                Return objValue

            Case TypeCode.Double
                Dim objValue As Double
                Return objValue

            Case TypeCode.SByte
                Dim objValue As SByte
                Return objValue

            Case TypeCode.Byte
                Dim objValue As Byte
                Return objValue

            Case TypeCode.Char
                Dim objValue As Char
                Return objValue

            Case TypeCode.Single
                Dim objValue As Single
                Return objValue

            Case TypeCode.UInt16
                Dim objValue As UInt16
                Return objValue

            Case TypeCode.UInt32
                Dim objValue As UInt32
                Return objValue

            Case TypeCode.UInt64
                Dim objValue As UInt64
                Return objValue

            Case Else
                Return Nothing

        End Select
    End Function
#End Region

End Class

#Region "Subject Events"

''' <summary>
''' This is passed to all four Subject events. Save reads Cancel only after OnBeforeSave.
''' </summary>
Public Class SubjectVOEventArgs
    Inherits EventArgs

    Dim objValueObject As IValueObject
    Dim blnCancel As Boolean

    Public Property ValueObject() As IValueObject
        Get
            Return objValueObject
        End Get
        Set(ByVal value As IValueObject)
            objValueObject = value
        End Set
    End Property

    ''' <summary>
    ''' True skips the facade save and OnSaving; OnAfterSave is still raised.
    ''' </summary>
    Public Property Cancel() As Boolean
        Get
            Return blnCancel
        End Get
        Set(ByVal value As Boolean)
            blnCancel = value
        End Set
    End Property

End Class

#End Region
