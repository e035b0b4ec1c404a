''' <summary>
''' 検出されたXMLレコードを表すクラス
''' </summary>
Public Class DetectedRecord
    Public Property Name As String
    Public Property Extension As String
    Public Property Icon As String
    Public Property BinStart As Integer
    Public Property BinLength As Integer
End Class

''' <summary>
''' 音色インデックスの1項目を表すクラス
''' </summary>
Public Class VoiceIndexItem
    Public Property VoiceName As String
    Public Property VoiceType As String    ' Normal/Drum
    Public Property MSB As Integer       ' Bn_00
    Public Property LSB As Integer       ' Bn_32  
    Public Property PC As Integer        ' Cn_PC
    Public Property Icon As String
    Public Property XmlRecord As DetectedRecord
    ''' <summary>
    ''' Starts as an empty list, so callers can add names without a null check.
    ''' </summary>
    Public Property ReferencedAPCp As New List(Of String)  ' APCp参照ファイル名一覧
    Public Property HasValidSamples As Boolean

    Public Overrides Function ToString() As String
        ' D3 pads each number to three digits, so MSB 0, LSB 32 and PC 5 read "MSB:000 LSB:032
        ' PC:005".
        Return $"{VoiceName} ({VoiceType}) - MSB:{MSB:D3} LSB:{LSB:D3} PC:{PC:D3}"
    End Function
End Class

#Region "SampleInfo related classes"
''' <summary>
''' 波形情報を表すクラス
''' </summary>
Public Class WaveformInfo
    Public Property Number As Integer
    Public Property UseStereoCh As Boolean
    Public Property Keybanks As New List(Of KeybankInfo)
End Class

''' <summary>
''' キーバンク情報を表すクラス
''' </summary>
Public Class KeybankInfo
    Public Property Number As Integer
    Public Property NoteLimitHi As String
    Public Property NoteLimitLo As String
    Public Property VelocityLimitHi As Integer
    Public Property VelocityLimitLo As Integer
    Public Property Samples As New List(Of SampleInfo)
End Class

''' <summary>
''' 1つの発音タイミングに使用する原音、レイヤー構成音などの情報の単位を表すクラス
''' </summary>
Public Class SampleGroup
    Public Property LayerNumber As Integer
    Public Property NoteLimitLo As String
    Public Property NoteLimitHi As String
    Public Property VelocityLimitLo As Integer
    Public Property VelocityLimitHi As Integer

    Public Property MonoSample As SampleInfo
    Public Property LeftSample As SampleInfo
    Public Property RightSample As SampleInfo

    Public ReadOnly Property IsMonoOnly As Boolean
        Get
            ' True only when neither side sample is set. A group with a mono sample plus one
            ' side sample is neither mono-only nor stereo.
            Return MonoSample IsNot Nothing AndAlso LeftSample Is Nothing AndAlso RightSample Is Nothing
        End Get
    End Property

    Public ReadOnly Property IsStereo As Boolean
        Get
            ' Ignores MonoSample, so a group holding all three samples counts as stereo.
            Return LeftSample IsNot Nothing AndAlso RightSample IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property HasValidSamples As Boolean
        Get
            If IsMonoOnly Then
                ' MonoSample is known to be set here, because IsMonoOnly checked it.
                Return MonoSample.IsValid
            ElseIf IsStereo Then
                Return LeftSample.IsValid AndAlso RightSample.IsValid
            Else
                ' Any other layout, such as a lone left sample or no samples at all, counts as
                ' invalid.
                Return False
            End If
        End Get
    End Property
End Class

''' <summary>
''' 音声ファイル情報を表すクラス
''' </summary>
Public Class SampleInfo
    Public Property Position As String
    Public Property WaveFilePath As String
    Public Property WaveType As String
    Public Property IsValid As Boolean
    Public Property LoopStartPoint As Integer
    Public Property LoopEndPoint As Integer
    Public Property CenterNote As Integer
    Public Property LowNote As Integer
    Public Property HighNote As Integer
    Public Property LowVelocity As Integer
    Public Property HighVelocity As Integer
    Public Property OneShot As Boolean
End Class
#End Region

''' <summary>
''' Sorts ListViewItems by sub-item 2, then sub-item 1, then the item text. Every item needs at
''' least three sub-items, or reading SubItems(2) throws. Any object that is not a ListViewItem
''' makes DirectCast throw.
''' </summary>
Public Class FastScanComparer
    Implements IComparer

    ''' <summary>
    ''' Compares two objects and returns a value indicating whether one is less than, 
    ''' equal to, or greater than the other.
    ''' </summary>
    ''' <param name="x">The first object to compare.</param>
    ''' <param name="y">The second object to compare.</param>
    ''' <returns>Returns a value that indicates the relative order of the objects being compared.</returns>
    ''' <remarks>
    ''' The implementation uses String.Compare to perform the comparison.
    ''' </remarks>
    Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
        Dim item1 As ListViewItem = DirectCast(x, ListViewItem)
        Dim item2 As ListViewItem = DirectCast(y, ListViewItem)

        ' Compare first by sub-item 2
        Dim result As Integer = String.Compare(item1.SubItems(2).Text, item2.SubItems(2).Text)

        ' The comparison is by text, so numbers order by characters, e.g. "10" before "9",
        ' unless they are zero-padded.
        If result <> 0 Then
            Return result
        End If

        ' Compare next by sub-item 1
        result = String.Compare(item1.SubItems(1).Text, item2.SubItems(1).Text)

        If result <> 0 Then
            Return result
        End If

        ' Finally compare by the item text
        Return String.Compare(item1.Text, item2.Text)
    End Function
End Class
