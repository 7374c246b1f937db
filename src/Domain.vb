' Describes a domain record. ID, name, display order, timestamps, the disabled flag and the byte
' data are ordinary properties, while the connection settings below (context type, server, port,
' container, options and credentials) carry NotMapped and start at zero or empty.
Option Strict On
Option Explicit On
Option Infer On


Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.DirectoryServices.AccountManagement

Public Class Domain
    Public Property ID As Integer
    Public Property DomainName As String
    Public Property DisplayOrder As Integer
    Public Property ModifyTime As Date
    Public Property CreateTime As Date
    Public Property Disabled As Boolean
    Public Property BData As Byte()


    ''' <summary>
    ''' NotMapped keeps each marked property out of the database schema mapping.
    ''' </summary>
    <NotMapped>
    Public Property ContextType As UShort = 0
    <NotMapped>
    Public Property Server As String = String.Empty
    <NotMapped>
    Public Property Port As UShort = 0
    <NotMapped>
    Public Property ContainerDN As String = String.Empty
    <NotMapped>
    Public Property ContextOptions As UShort = 0
    <NotMapped>
    Public Property Username As String = String.Empty
    <NotMapped>
    Public Property Password As String = String.Empty

End Class
