' Declares a public class with no members, fields or behavior of its own.
Option Explicit On 

Imports System.Windows.Forms
Imports Microsoft.VisualBasic

Public Class Experimental
End Class
