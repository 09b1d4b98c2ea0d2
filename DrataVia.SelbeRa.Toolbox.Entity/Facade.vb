' Wraps a data adapter so that each delete, load and save follows the same sequence. It runs the
' execution providers for the Before moment, raises the Before event, calls the adapter, runs the
' providers for the After moment, and then raises the After event. Providers run in ascending
' Order and may replace the value object, since it is handed to them by reference. An exception
' from one provider is logged as a warning, and the remaining providers still run. Derived classes
' must assign Adapter before calling these methods, because the methods use the stored adapter
' directly.
Imports DrataVia.Library.Validator
Imports System.Web
Imports System.Linq
Imports DrataVia.Monitoring
Imports DrataVia.DataAccess.Controls
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.SelbeRa.Toolbox.Entity.Extentions
Imports DrataVia.SelbeRa.Toolbox.Entity.Attribute

''' <summary>
''' Glowny obiekt sterujacy
''' </summary>
Public Class Facade
    Implements DrataVia.SelbeRa.Toolbox.Entity.IFacade
    Implements System.IDisposable


#Region "Properties"

    ''' <summary>
    ''' Stored as IAdapter, but the Adapter property casts it back to the concrete Adapter, so
    ''' CloneValueObject needs an instance of that class.
    ''' </summary>
    Private objAdapter As IAdapter

    ''' <summary>
    ''' Adapter
    ''' </summary>
    Protected Property Adapter() As DrataVia.SelbeRa.Toolbox.Entity.Adapter
        Get
            Return CType(objAdapter, DrataVia.SelbeRa.Toolbox.Entity.Adapter)
        End Get
        Set(ByVal Value As DrataVia.SelbeRa.Toolbox.Entity.Adapter)
            objAdapter = Value
        End Set
    End Property

#End Region

#Region "Methods"

    Public Function DeleteByPK(ByVal Item As DrataVia.SelbeRa.Toolbox.Entity.IValueObject) As Boolean Implements DrataVia.SelbeRa.Toolbox.Entity.IFacade.DeleteByPK

        ' ExecuteExtentions takes Item by reference, so a provider that swaps the object here
        ' changes what the adapter deletes.
        Me.ExecuteExtentions(Item, ExecutionMoment.BeforeDeleteByPK)
        RaiseEvent OnBeforeDeleteByPK(Me, System.EventArgs.Empty)
        ' The adapter's result is returned as is; the After providers cannot change it, since they
        ' act on Item, not on the Boolean.
        DeleteByPK = objAdapter.DeleteByPK(Item)
        Me.ExecuteExtentions(Item, ExecutionMoment.AfterDeleteByPK)
        RaiseEvent OnAfterDeleteByPK(Me, System.EventArgs.Empty)
    End Function

    Public Function GetByPK(ByVal Item As DrataVia.SelbeRa.Toolbox.Entity.IValueObject) As DrataVia.SelbeRa.Toolbox.Entity.IValueObject Implements DrataVia.SelbeRa.Toolbox.Entity.IFacade.GetByPK

        Me.ExecuteExtentions(Item, ExecutionMoment.BeforeGetByPK)
        RaiseEvent OnBeforeGetByPK(Me, System.EventArgs.Empty)
        Dim loaded As DrataVia.SelbeRa.Toolbox.Entity.IValueObject = objAdapter.GetByPK(Item)
        ' The After extensions receive the object the adapter returned, and may replace it.
        Me.ExecuteExtentions(loaded, ExecutionMoment.AfterGetByPK)
        RaiseEvent OnAfterGetByPK(Me, System.EventArgs.Empty)
        GetByPK = loaded

    End Function

    Public Function Save(ByVal Item As DrataVia.SelbeRa.Toolbox.Entity.IValueObject) As DrataVia.SelbeRa.Toolbox.Entity.IValueObject Implements DrataVia.SelbeRa.Toolbox.Entity.IFacade.Save
        Me.ExecuteExtentions(Item, ExecutionMoment.BeforeSave)
        RaiseEvent OnBeforeSave(Me, System.EventArgs.Empty)
        ' The object the adapter returns replaces Item, so the After providers and the caller both
        ' see that one.
        Item = objAdapter.Save(Item)
        Me.ExecuteExtentions(Item, ExecutionMoment.AfterSave)
        RaiseEvent OnAfterSave(Me, System.EventArgs.Empty)
        Return Item
    End Function

    Public Sub Dispose() Implements System.IDisposable.Dispose
        System.GC.SuppressFinalize(Me)
    End Sub


    Public Function CloneValueObject() As DrataVia.SelbeRa.Toolbox.Entity.IValueObject Implements DrataVia.SelbeRa.Toolbox.Entity.IFacade.CloneValueObject
        Return Adapter.CloneValueObject
    End Function

#End Region

#Region "Events"
    ''' <summary>
    ''' Delegat wykonywany przed zapisem pola
    ''' </summary>
    Public Event OnBeforeSave(ByVal sender As Object, ByVal e As System.EventArgs)

    Public Event OnAfterSave(ByVal sender As Object, ByVal e As System.EventArgs)

    Public Event OnBeforeDeleteByPK(ByVal sender As Object, ByVal e As System.EventArgs)

    Public Event OnAfterDeleteByPK(ByVal sender As Object, ByVal e As System.EventArgs)

    Public Event OnBeforeGetByPK(ByVal sender As Object, ByVal e As System.EventArgs)

    Public Event OnAfterGetByPK(ByVal sender As Object, ByVal e As System.EventArgs)

#End Region

#Region "Private Methods"
    Private Sub ExecuteExtentions(ByRef item As DrataVia.SelbeRa.Toolbox.Entity.IValueObject, ByVal moment As ExecutionMoment)

        Dim exFops As FormExecutionProvider() = ExecutionProviders.GetProviders
        If exFops IsNot Nothing AndAlso exFops.Any Then

            ' Strips the last 11 characters of the type name, so a type named CustomerValueObject
            ' gives Customer. A type name shorter than 11 characters makes Substring throw.
            Dim formAlias As String = item.GetType().Name.Substring(0, item.GetType.Name.Length - 11)

            ' OrderBy is stable, so providers with equal Order keep the order in which composition
            ' returned them.
            For Each exFop In exFops.OrderBy(Function(p) p.Order)
                Try
                    exFop.ProcessExecution(item, formAlias, moment)
                Catch ex As System.Exception
                    ' Catching per provider keeps one failing extension from stopping the
                    ' operation; the warning names the provider, alias and moment, followed by the
                    ' full exception text.
                    Events.Raise(EventTypes.Warning, "Forms.ExecuteExtentions", String.Format("Error executing provider {0} for form {1} at moment {2}", exFop.Identifier, formAlias, moment) & ChrW(13) & ChrW(10) & ex.ToString, CType(111000, EventCodes), Nothing)
                End Try
            Next ' for
        End If
    End Sub
#End Region


End Class
