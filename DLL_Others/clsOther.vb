Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows.Forms

''' <summary>
''' Shared helpers of the registration screen.
''' The patients' names and HKID are stored as text formed like this: Base64 of the 16-byte IV
''' followed by the AES-256-CBC cipher text (PKCS7 padding) of the UTF-8 value, the key being the
''' SHA-256 hash of the UTF-8 DecryptCode. An empty value is stored empty.
''' </summary>
Public Class clsOther
    Public Function AES_Decrypt(ByVal psText As String, ByVal psKey As String) As String
        If String.IsNullOrEmpty(psText) Then Return ""

        Dim bData() As Byte = Convert.FromBase64String(psText)
        Using oAes As Aes = Aes.Create()
            Using oSha As SHA256 = SHA256.Create()
                oAes.Key = oSha.ComputeHash(Encoding.UTF8.GetBytes(psKey))
            End Using
            oAes.IV = bData.Take(16).ToArray
            Using oDecryptor As ICryptoTransform = oAes.CreateDecryptor()
                Return Encoding.UTF8.GetString(oDecryptor.TransformFinalBlock(bData, 16, bData.Length - 16))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Adds a text column to pgrd. psName is both the column's Name and its DataPropertyName, the
    ''' id the caller looks the column up by; the other values go to the column property of the
    ''' same name.
    ''' </summary>
    Public Sub addColumn(ByVal pgrd As DataGridView, ByVal psHeaderText As String, ByVal psName As String, ByVal piWidth As Integer,
                         ByVal piAutoSizeMode As DataGridViewAutoSizeColumnMode, ByVal pbVisible As Boolean, ByVal pbReadOnly As Boolean,
                         ByVal piSortMode As DataGridViewColumnSortMode, ByVal psFormat As String, ByVal piAlignment As DataGridViewContentAlignment,
                         ByVal pobjTag As Object)
        Dim col As New DataGridViewTextBoxColumn

        With col
            .HeaderText = psHeaderText
            .Name = psName
            .DataPropertyName = psName
            .Width = piWidth
            .AutoSizeMode = piAutoSizeMode
            .Visible = pbVisible
            .ReadOnly = pbReadOnly
            .SortMode = piSortMode
            .DefaultCellStyle.Format = psFormat
            .DefaultCellStyle.Alignment = piAlignment
            .Tag = pobjTag
        End With

        pgrd.Columns.Add(col)
    End Sub
End Class
