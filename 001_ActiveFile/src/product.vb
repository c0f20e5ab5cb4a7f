' Holds the product's version, display name and web address as shared constants.
Option Strict Off
Option Explicit On
Module Product
    Public Const sVersion As String = "1.1"
	Public Const sProductName As String = "ASFT File.Transfer CS"
	Public Const sProductUrl As String = "http://www.vendor.example/activefile/"
End Module
