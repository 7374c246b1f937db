' Data class whose UID, DNam, UNam, QID and BData take part in the entity mapping, while the four
' NotMapped properties QText, QHint, QAnsMd5 and QCQID are left out of it and hold values only in
' memory.
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

Public Class QView

    Public Property UID() As Integer
    Public Property DNam() As String
    Public Property UNam() As String
    Public Property QID() As Integer
    Public Property BData() As Byte()
    <NotMapped()>
    Public Property QText() As String
    <NotMapped()>
    Public Property QHint() As String
    <NotMapped()>
    Public Property QAnsMd5() As Byte()
    <NotMapped()>
    Public Property QCQID() As Integer

End Class
