' Default factory that returns a new metadata object on every call: query lists, objects, fields
' and parameters. One shared instance is exposed through GetObjectFactory.
Namespace Data.DbCore.DefaultObjects
    Friend Class DbObjectFactoryDefault
        Implements IDbObjectFactory

        Private Shared ReadOnly _ObjectFactory As New DbObjectFactoryDefault

        Public Shared ReadOnly Property GetObjectFactory As IDbObjectFactory
            Get
                Return _ObjectFactory
            End Get
        End Property

        Public Function CreateQueryListInfo() As IDbQueryListInfo Implements IDbObjectFactory.CreateQueryListInfo
            Return New DbQueryListInfo
        End Function

        Public Function CreateObjectInfo() As IDbObjectInfo Implements IDbObjectFactory.CreateObjectInfo
            Return New DbObjectInfo
        End Function

        Public Function CreateFieldInfo() As IDbFieldInfo Implements IDbObjectFactory.CreateFieldInfo
            Return New DbFieldInfo
        End Function

        ''' <summary>
        ''' Parameters share the IDbFieldInfo interface with fields but are built as
        ''' DbParameterInfo, whose IsField is False.
        ''' </summary>
        Public Function CreateParameterInfo() As IDbFieldInfo Implements IDbObjectFactory.CreateParameterInfo
            Return New DbParameterInfo
        End Function

        Public Function CreateHandlerInfo() As IDbHandlerInfo Implements IDbObjectFactory.CreateHandlerInfo
            ' This default set has no handler type, so callers always receive Nothing.
            Return Nothing
        End Function

    End Class

End Namespace
