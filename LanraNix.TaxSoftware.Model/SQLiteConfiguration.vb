Imports System.Data.Common
Imports System.Data.Entity
Imports System.Data.Entity.Core.Common
Imports System.Data.Entity.Core.EntityClient
Imports System.Data.Entity.Infrastructure
Imports System.Data.SQLite
Imports System.Data.SQLite.EF6

''' <summary>
''' Entity Framework set-up for the SQLite data file, made in code so that it does not rest on the
''' DbProviderFactories section of machine.config (which Mono does not fill for SQLite). Both contexts use it.
''' The connection strings name the provider "System.Data.SQLite". The contexts map onto an existing
''' schema, so no database initializer runs (no creation, no migrations).
''' </summary>
Public Class SQLiteConfiguration
    Inherits DbConfiguration

    Public Sub New()
        SetProviderFactory("System.Data.SQLite", SQLiteFactory.Instance)
        SetProviderFactory("System.Data.SQLite.EF6", SQLiteProviderFactory.Instance)
        SetProviderServices("System.Data.SQLite", CType(SQLiteProviderFactory.Instance.GetService(GetType(DbProviderServices)), DbProviderServices))
        SetProviderFactoryResolver(New SQLiteProviderFactoryResolver())
        SetDatabaseInitializer(Of TaxSoftwareDataEntities)(Nothing)
        SetDatabaseInitializer(Of TaxSoftwareDBModelContainer)(Nothing)
    End Sub

    ''' <summary>
    ''' Answers the provider factory of an open connection; without it EF fails under Mono with
    ''' "A null was returned after calling the 'get_ProviderFactory' method".
    ''' </summary>
    Private Class SQLiteProviderFactoryResolver
        Implements IDbProviderFactoryResolver

        Public Function ResolveProviderFactory(connection As DbConnection) As DbProviderFactory Implements IDbProviderFactoryResolver.ResolveProviderFactory
            If TypeOf connection Is SQLiteConnection Then
                Return SQLiteFactory.Instance
            End If
            If TypeOf connection Is EntityConnection Then
                Return EntityProviderFactory.Instance
            End If
            Return DbProviderFactories.GetFactory(connection)
        End Function
    End Class
End Class
