' Maps a product enum value to a registry branch name and a web page, and looks up an installed
' product's executable path through the registry helper held in ProjectWrapper. Most products read
' a "Path" value under their branch name. The branch handled by getSqlStripesExec instead reads a
' fixed machine-wide key and restores the helper's root and prefix afterwards. A product counts as
' installed when the path found names an existing file.
Namespace Common
    Public Class DLProductInfo
        Public Enum ProductsEnum
            ProductEnumClipTable
            ProductEnumDbFileExplorer
            ProductEnumLogTableViewer
            ProductEnumSqlStripes
            ProductEnumDCC
            ProductEnumSqlTableZip
            ProductEnumSuperBulkCopy
            ProductEnumLoggerConsole
        End Enum

        Public Property ProjectWrapper As DLProjectWrapper

        ''' <summary>
        ''' Looks first under SOFTWARE\Wow6432Node\ of LocalMachine, the 32-bit view on 64-bit
        ''' Windows, and retries under SOFTWARE\ only when that read throws. A Nothing result
        ''' without an exception gets no retry, and an exception from the retry reaches the caller.
        ''' </summary>
        Private Function getSqlStripesExec() As Object
            Dim res As String = ""
            Dim savedKeyPrefix As String = ""
            Dim savedRoot As Object = Nothing
            ' Passing the app name sets Reg.AppName, so the reads below look in this product's
            ' branch.
            ProjectWrapper.InitReg("SQLStripes")

            With ProjectWrapper.Reg
                Try
                    savedKeyPrefix = .keyPrefix
                    savedRoot = .Root
                    .Root = Microsoft.Win32.Registry.LocalMachine
                    .keyPrefix = "SOFTWARE\Wow6432Node\"
                    res = .GetValue("EXEFullPath", Nothing, False)
                Catch ex As Exception
                    .Root = Microsoft.Win32.Registry.LocalMachine
                    .keyPrefix = "SOFTWARE\"
                    res = .GetValue("EXEFullPath", Nothing, False)
                Finally
                    ' An empty saved prefix is not written back, so in that case Reg keeps the
                    ' prefix set above after this method returns.
                    If savedKeyPrefix <> "" Then
                        .keyPrefix = savedKeyPrefix
                    End If
                    If Not savedRoot Is Nothing Then
                        .Root = savedRoot
                    End If
                End Try
            End With
            Return res
        End Function

        ''' <summary>
        ''' Each of the eight enum values has a branch name here. An empty result comes only from a
        ''' value outside the enum, and GetProductExecutable treats empty as unknown.
        ''' </summary>
        Public Shared Function ProductEnumToRegistryBranchName(Product As ProductsEnum) As String
            Dim res As String = ""

            If Product = ProductsEnum.ProductEnumClipTable Then
                res = "SQL ClipTable"
            ElseIf Product = ProductsEnum.ProductEnumDbFileExplorer Then
                res = "Database Space Explorer"
            ElseIf Product = ProductsEnum.ProductEnumLogTableViewer Then
                res = "Log4Sql Enterprise Suite"
            ElseIf Product = ProductsEnum.ProductEnumDCC Then
                res = "Database Control Center"
            ElseIf Product = ProductsEnum.ProductEnumSqlTableZip Then
                res = "SqlTableZip"
            ElseIf Product = ProductsEnum.ProductEnumSqlStripes Then
                res = "SqlStripes"
            ElseIf Product = ProductsEnum.ProductEnumSuperBulkCopy Then
                res = "SuperBulkCopy"
            ElseIf Product = ProductsEnum.ProductEnumLoggerConsole Then
                res = "LoggerConsole"
            End If
            Return res
        End Function

        ''' <summary>
        ''' Values without a case, such as ProductEnumDCC and ProductEnumLoggerConsole, get the
        ''' general fallback address.
        ''' </summary>
        Public Shared Function GetProductWebPage(ByVal Product As ProductsEnum) As String
            Dim res As String = ""

            Select Case Product
                Case ProductsEnum.ProductEnumClipTable
                    res = "http://www.vendor.example/products/cliptable"
                Case ProductsEnum.ProductEnumDbFileExplorer
                    res = "http://www.vendor.example/products/dbfileexplorer"
                Case ProductsEnum.ProductEnumSqlTableZip
                    res = "http://www.vendor.example/products/sqltablezip"
                Case ProductsEnum.ProductEnumLogTableViewer
                    res = "http://www.vendor.example/products/logtableviewer"
                Case ProductsEnum.ProductEnumSqlStripes
                    res = "http://www.vendor.example/sqlstripes"
                Case ProductsEnum.ProductEnumSuperBulkCopy
                    res = "http://www.vendor.example/products/superbulkcopy"
                Case Else
                    res = "http://www.vendor.example"
            End Select

            Return res
        End Function

        Public Function GetProductExecutable(Product As ProductsEnum) As String
            Dim res As String = ""

            ' Branches on the registry name, not the enum, so the special lookup depends on the
            ' exact text returned for that product.
            Dim regBranch As String = ProductEnumToRegistryBranchName(Product)

            If regBranch <> "" Then
                Select Case regBranch
                    Case "SqlStripes"
                        res = getSqlStripesExec()
                    Case Else
                        ' Creates the helper on first use when this instance was built around a
                        ' wrapper without one.
                        If ProjectWrapper.Reg Is Nothing Then
                            ProjectWrapper.InitReg()
                        End If
                        With ProjectWrapper.Reg
                            ' AppName stays set to this branch on the shared helper after the
                            ' call, so later users of ProjectWrapper.Reg read from this product's
                            ' branch.
                            .AppName = regBranch
                            res = .GetValue("Path", Nothing, False)
                        End With
                End Select
            End If
            Return res
        End Function

        Public Function IsProductInstalled(Product As ProductsEnum) As Boolean
            ' Installed means the registry path exists as a file. A missing value or a product
            ' with no branch yields an empty path.
            Return FileIO.FileSystem.FileExists(GetProductExecutable(Product))
        End Function

        Public Sub New()
            ' Always Nothing inside a constructor, so the parameterless form always builds its own
            ' wrapper with a logger and a registry helper.
            If ProjectWrapper Is Nothing Then
                ProjectWrapper = New DLProjectWrapper
                ProjectWrapper.InitLog("DLProductInfo", DLLogger.LogDataType_Enum.LogToGalteZaPipe)

                ProjectWrapper.InitReg()
            End If
        End Sub

        ''' <summary>
        ''' Shares the caller's wrapper. Its Reg may still be Nothing, which GetProductExecutable
        ''' and getSqlStripesExec handle through InitReg.
        ''' </summary>
        Public Sub New(_ProjectWrapper As DLProjectWrapper)
            ProjectWrapper = _ProjectWrapper
        End Sub
    End Class

End Namespace
