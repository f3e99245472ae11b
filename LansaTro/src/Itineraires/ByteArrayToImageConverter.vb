' WPF binding converter that turns PNG-encoded bytes into an image and back. Convert decodes the
' first PNG frame, and ConvertBack encodes a BitmapSource as a single-frame PNG and returns the
' bytes. A Nothing input yields Nothing in both directions.
Imports System.Windows.Data
Imports System.Windows.Media.Imaging
Imports System.IO
Namespace Itineraires
<ValueConversion(GetType(Byte()), GetType(BitmapSource))> _
Public Class ByteArrayToImageConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim buffer As Byte() = value
        If (buffer Is Nothing) Then
            Return Nothing
        End If

        Using stream As Stream = New MemoryStream(buffer)
            stream.Seek(0, SeekOrigin.Begin)
            ' OnLoad decodes all pixels now, so the returned frame still works after the Using
            ' block disposes the MemoryStream.
            Dim decoder As New PngBitmapDecoder(stream, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad)
            If decoder.Frames IsNot Nothing And decoder.Frames.Count > 0 Then
                Dim source As BitmapSource = decoder.Frames(0)
                Return source
            End If
        End Using

        ' Reached when the decoder finds no frames.
        Return Nothing


    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim bitmap = CType(value, BitmapSource)
        If bitmap Is Nothing Then
            Return Nothing
        End If
        Dim encoder As BitmapEncoder = New PngBitmapEncoder
        encoder.Frames.Add(BitmapFrame.Create(bitmap))
        Using ms As New MemoryStream()
            encoder.Save(ms)

            Return ms.ToArray
        End Using
    End Function
End Class
End Namespace
