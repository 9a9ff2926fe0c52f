' Hands out numbered temporary files in one folder. Ids are issued from -1 downward, and each file
' is named by the id's absolute value, so ids -1 and -2 map to files "1" and "2" in m_sFolder.
' Both open methods return Nothing on any exception instead of throwing.
Imports WaspPad.general.modGeneral
Namespace management
Friend Class CTempStore


#Region " privae vars "
    Private m_iNextId As Integer = -1
    Friend m_sFolder As String = ""
#End Region

#Region " Id factory "
    Private Function GetNextTempId() As Integer
        'This depends on the temp id system assigning id's from -1 (first) downwards
        Dim iReturn As Integer = m_iNextId 'Temp ids are negative
        m_iNextId -= 1
        Return iReturn
    End Function
#End Region

#Region " constructor "
    Sub New(ByVal sFolder As String)
        m_sFolder = sFolder
    End Sub
#End Region

#Region " Access "

    ''' <summary>
    ''' The id is taken before the open is tried, so it is used up even when Nothing comes back.
    ''' FileMode.Create replaces any file already under that name.
    ''' </summary>
    Function OpenNew(ByRef idReturn As Integer) As System.IO.Stream
        idReturn = GetNextTempId()
        Try
            Return New System.IO.FileStream(m_sFolder + "\" + Math.Abs(idReturn).ToString, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite)
        Catch ex As System.Exception
            Return Nothing
        End Try
    End Function

    Function OpenExisting(ByVal id As Integer, ByVal FileAccess As System.IO.FileAccess) As System.IO.Stream
        Try
            Return New System.IO.FileStream(m_sFolder + "\" + Math.Abs(id).ToString, System.IO.FileMode.Open, FileAccess)
        Catch ex As System.Exception
            Return Nothing
        End Try
    End Function

#End Region

    ''' <summary>
    ''' The id comes back whether or not a stream was opened and the image written.
    ''' </summary>
    Function WriteImg(ByVal img As Image) As Integer
        Dim idReturn As Integer = 0
        Dim stream As IO.Stream = OpenNew(idReturn)
        If stream IsNot Nothing Then
            WriteImgToStream(img, stream)
            stream.Close()
        End If
        Return idReturn
    End Function

End Class
End Namespace
