' Declares a callback delegate that receives minimum, maximum and current integer values.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Security.Cryptography

Public Delegate Sub CryptoProgressCallBack(ByVal min As Integer, _
  ByVal max As Integer, ByVal value As Integer)
