Namespace RenroNor.Registry

    Partial Public Class SerializableRegistryKey

        ''' <summary>
        ''' Writes the key as .reg text: "[CurrentName]" on a new line, one line per value, then
        ''' each child in the same writer, depth first.
        ''' </summary>
        Public Overridable Sub WriteOutRegistry(ByVal writer As ISequenceWriter)
            OnProcessing(New RegistrySerializationProcessingEventArgs(BaseKey, CurrentName, MachineName, RegistrySerializationDirection.Inbound))
            writer.Write(System.Environment.NewLine)
            writer.Write(String.Format("[{0}]", CurrentName))
            writer.Write(System.Environment.NewLine)

            If Values IsNot Nothing Then
                For i As Integer = 0 To Values.Count - 1
                    writer.Write(Values(i).Name, Values(i))
                    writer.Write(System.Environment.NewLine)
                Next i
            End If

            If Keys IsNot Nothing Then
                For i As Integer = 0 To Keys.Length - 1
                    Keys(i).WriteOutRegistry(writer)
                Next i
            End If
        End Sub

    End Class

End Namespace
