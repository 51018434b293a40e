' MANDARA10 本体の代役（stub）です。本物の本体はこのプロジェクトにもこのマシンにもありません。
' 起動されると、そのことを自分のフォルダーの MANDARA10.log に一行追記して終わります。
Module MANDARA10
    Sub Main()
        'Form1.vb は "\MANDARA10.exe" で起動するので、Mono ではパスに \ が残る
        Dim dirPath As String = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location.Replace("\"c, "/"c))
        File.AppendAllText(Path.Combine(dirPath, "MANDARA10.log"), "started " & Now.ToString("s") & vbLf)
    End Sub
End Module
