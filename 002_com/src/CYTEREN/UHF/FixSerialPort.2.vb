Imports System
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Diagnostics.CodeAnalysis
Imports System.IO.Ports

Namespace CYTEREN.UHF
''' <summary>
''' Represents the method that will handle the BreakStateChanged event of a FixSerialPort.
''' </summary>
Public Delegate Sub FixBreakStateChangeEventHandler(ByVal sender As Object, ByVal e As System.IO.Ports.BreakStateChangedEventArgs)
End Namespace
