Imports System.IO

Namespace Framework
    ''' <summary>
    ''' A module on the CAN bus, read through QdCan.Instance.
    ''' </summary>
    Public Class CanModule
        Public Enum status
            OK
            Failed
        End Enum

        Private ReadOnly nodeID As Integer
        ''' <summary>The module's name, object 0x1008; empty when the node does not answer.</summary>
        Public ReadOnly nodeName As String = ""

        Public Sub New(nodeID As Integer)
            Me.nodeID = nodeID
            Try
                nodeName = QdCan.Instance.ReadSDO(nodeID, &H1008, 0, TCanType.STR)
            Catch ex As CANException
            End Try
        End Sub

        ''' <summary>
        ''' Writes the module SROM to "node_name.srom" in folder and appends the node's options to
        ''' OptionDump.txt there. A value the node cannot give is written as its error.
        ''' </summary>
        Public Function printToDirectory(folder As String) As status
            Dim result As status = status.OK
            Dim dump As New List(Of String) From {String.Format("Node {0}: {1}", nodeID, nodeName)}
            Try
                File.WriteAllBytes(Path.Combine(folder, nodeID & "_" & nodeName & ".srom"), QdCan.Instance.ReadSDO(nodeID, &H2000, 0, TCanType.Bin))
            Catch ex As CANException
                dump.Add("SROM: " & ex.Message)
                result = status.Failed
            End Try
            For Each optionObject In {New With {.Name = "Module options", .Index = &H2001}, New With {.Name = "GMR head option", .Index = &H2002}}
                Try
                    dump.Add(optionObject.Name & ": " & QdCan.Instance.ReadSDO(nodeID, optionObject.Index, 0, TCanType.S32))
                Catch ex As CANException
                    dump.Add(optionObject.Name & ": " & ex.Message)
                    result = status.Failed
                End Try
            Next
            File.AppendAllLines(Path.Combine(folder, "OptionDump.txt"), dump)
            Return result
        End Function
    End Class
End Namespace
