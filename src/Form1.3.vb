Option Strict Off
Option Explicit On

Imports DataLayer.Model
Imports DataLayer
Imports DataLayer.DAL
Imports DataLayer.Utility
Imports System.Data.SqlClient


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "
#End Region

End Class
