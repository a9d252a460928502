Imports HelixToolkit.Wpf
Imports Microsoft.Win32
Imports System
Imports System.Linq
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Media.Media3D

Partial Public Class MainWindow
    ' =================================================================
    ' VARIABILE DI STATO PER L'ESPORTAZIONE (Tiene in memoria la scena)
    ' =================================================================
    Private scenaCorrente As Assimp.Scene = Nothing
    ''' <summary>
    ''' Folder of the last loaded model. Export resolves texture sources against it, so it is set
    ''' together with scenaCorrente.
    ''' </summary>
    Private directoryModelloCorrente As String = Nothing

    Public Sub New()
        ' Obbligatorio: Inizializza i componenti grafici da XAML
        InitializeComponent()
    End Sub

    ' =================================================================
    ' FUNZIONALITÀ: Salvataggio e Esportazione del Modello 3D
    ' =================================================================
    Private Sub BtnSalvaFile_Click(sender As Object, e As RoutedEventArgs)
        ' Se non c'è nulla caricato in Assimp, blocca l'operazione
        If scenaCorrente Is Nothing Then
            ' Export works from the Assimp scene kept at load time, not from the WPF models in the
            ' viewport.
            MessageBox.Show("Nessun modello 3D caricato da poter esportare.", "Attenzione", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If

        ' Apri la finestra di dialogo per chiedere dove salvare il file
        Dim saveDialog As New Microsoft.Win32.SaveFileDialog()
        saveDialog.Title = "Esporta Modello 3D"
        saveDialog.FileName = "ModelloEsportato"
        saveDialog.Filter = "Wavefront OBJ (*.obj)|*.obj|StereoLithography STL (*.stl)|*.stl|Stanford PLY (*.ply)|*.ply|glTF 2.0 Testo (*.gltf)|*.gltf|glTF 2.0 Binario (*.glb)|*.glb|fbx 1.3 Binario (*.fbx)|*.fbx|3ds Binario (*.3ds)|*.3ds|x Binario (*.x)|*.x"
        ' FilterIndex is 1-based and follows the order of the Filter string. A new filter entry
        ' needs a matching Case, otherwise the format id stays empty and the export fails.
        saveDialog.FilterIndex = 1 ' Predefinito

        If saveDialog.ShowDialog() = True Then
            Dim percorsoSalvataggio As String = saveDialog.FileName
            Dim formatoAssimpId As String = "" ' Formato primario
            Dim formatoAssimpAlternativo As String = "" ' Formato di ripiego (text/asset)
            Dim glbDaConvertire As Boolean = False
            Dim glbSalvataggioTemporaneo As String = ""

            ' Decodifica dell'estensione scelta e a quale formato mappa nativamente la DLL
            Select Case saveDialog.FilterIndex
                Case 1 ' OBJ Wavefront
                    formatoAssimpId = "obj"
                Case 2 ' STL Stereolithography
                    formatoAssimpId = "stl"
                Case 3 ' PLY Stanford
                    formatoAssimpId = "ply"
                Case 4 ' GLTF 2.0 Testo
                    formatoAssimpId = "gltf2"
                    formatoAssimpAlternativo = "gltf" ' In caso il plugin gltf2 non esista, fallbacka su gltf (1.0/generico)
                Case 5 ' GLB 2.0 Binario
                    ' Gestisce il caso GLB. Assimp non lo supporta in scrittura in alcune build.
                    ' Se fallisce, useremo il GLTF2 testuale e lo convertiremo nativamente in binario GLB!
                    formatoAssimpId = "glb2"
                    formatoAssimpAlternativo = "glb"
                    glbDaConvertire = True
                    ' The temporary .gltf takes the target's folder and base name, so
                    ' "Modello.glb" is staged as "Modello.gltf" beside it.
                    glbSalvataggioTemporaneo = Path.ChangeExtension(percorsoSalvataggio, ".gltf")
                Case 6 ' fbx 1.3 Binario
                    formatoAssimpId = "fbx"
                Case 7 ' 3ds Binario
                    formatoAssimpId = "3ds"
                Case 8 ' x Binario
                    formatoAssimpId = "x"
            End Select

            Try
                Using exporter As New Assimp.AssimpContext()
                    ' ========================================================================
                    ' RISOLUZIONE PERCORSI TEXTURE PER L'ESPORTAZIONE
                    ' Copia e aggiorna i percorsi delle texture affinché siano relativi al file esportato
                    ' ========================================================================
                    If scenaCorrente.HasMaterials Then
                        ' This rewrites the materials of the loaded scene itself, so after an
                        ' export the stored scene holds bare texture file names. Later exports
                        ' still resolve them against the model folder.
                        For Each mat As Assimp.Material In scenaCorrente.Materials
                            If mat.HasTextureDiffuse Then
                                Dim texSlot As Assimp.TextureSlot = mat.TextureDiffuse
                                Dim originalFilePath As String = texSlot.FilePath
                                If Not String.IsNullOrEmpty(originalFilePath) Then
                                    Dim nomeFile As String = Path.GetFileName(originalFilePath)
                                    ' When exporting into the model's own folder, source and
                                    ' destination coincide and nothing is copied.
                                    Dim dirDestinazione As String = Path.GetDirectoryName(percorsoSalvataggio)
                                    Dim percorsoDestinazione As String = Path.Combine(dirDestinazione, nomeFile)

                                    ' Solo se il file sorgente originale esiste fisicamente e non è incorporato
                                    Try
                                        Dim percorsoSorgente As String = PercorsoInCartella(directoryModelloCorrente, originalFilePath)
                                        ' Sources outside the model folder are not copied. An
                                        ' existing file of the same name in the target folder is
                                        ' kept as is.
                                        If percorsoSorgente IsNot Nothing AndAlso File.Exists(percorsoSorgente) AndAlso Not File.Exists(percorsoDestinazione) Then
                                            File.Copy(percorsoSorgente, percorsoDestinazione, True)
                                        End If
                                    Catch ex As Exception
                                        ' Ignora errori di copia silenziosamente
                                    End Try

                                    ' Aggiorna il percorso relativo alla sola directory del file esportato
                                    texSlot.FilePath = nomeFile
                                    ' The path is rewritten even when the copy was skipped or
                                    ' failed, so the exported file always names a texture beside
                                    ' itself.
                                    mat.TextureDiffuse = texSlot
                                End If
                            End If
                        Next
                    End If

                    ' The order is primary format, then the alternative. For GLB only, a third
                    ' attempt writes text glTF to the temporary path for the manual conversion
                    ' below. Without an alternative, the primary error is rethrown unchanged.
                    Try
                        ' Caso GLB nativo (richiede il salvataggio temporaneo seguito da conversione manuale)
                        If glbDaConvertire Then
                            If Not exporter.ExportFile(scenaCorrente, percorsoSalvataggio, formatoAssimpId) Then Throw New Exception("Assimp non ha esportato il formato " & formatoAssimpId)
                            glbDaConvertire = False
                        Else
                            If Not exporter.ExportFile(scenaCorrente, percorsoSalvataggio, formatoAssimpId) Then Throw New Exception("Assimp non ha esportato il formato " & formatoAssimpId)
                        End If
                    Catch exPrimario As Exception
                        ' Fallback al formato alternativo (gltf1/generico)
                        If Not String.IsNullOrEmpty(formatoAssimpAlternativo) Then
                            Try
                                If Not exporter.ExportFile(scenaCorrente, percorsoSalvataggio, formatoAssimpAlternativo) Then Throw New Exception("Assimp non ha esportato il formato " & formatoAssimpAlternativo)
                                glbDaConvertire = False
                            Catch exAlt As Exception
                                ' Se il fallback su GLTF2 aveva invece la necessità di GLB nativo:
                                If glbDaConvertire Then
                                    Try
                                        ' If this attempt fails it falls to the plain "gltf"
                                        ' export. If that throws too, the exception reaches the
                                        ' outer handler.
                                        If Not exporter.ExportFile(scenaCorrente, glbSalvataggioTemporaneo, "gltf2") Then Throw New Exception("Assimp non ha esportato il formato gltf2")
                                    Catch
                                        ' Prova come gltf base nativo
                                        If Not exporter.ExportFile(scenaCorrente, glbSalvataggioTemporaneo, "gltf") Then Throw New Exception("Assimp non ha esportato il formato gltf")
                                    End Try
                                Else
                                    ' For formats with an alternative, the alternative's error is
                                    ' reported, not the primary one.
                                    Throw exAlt
                                End If
                            End Try
                        Else
                            Throw exPrimario
                        End If
                    End Try
                End Using

                ' ========================================================================
                ' CONVERSIONE NATIVA GLB: Genera un file GLB reale se la DLL non lo supporta
                ' ========================================================================
                If glbDaConvertire AndAlso File.Exists(glbSalvataggioTemporaneo) Then
                    Try
                        ' 1. Legge il JSON testuale esportato temporaneamente
                        Dim gltfJson As String = File.ReadAllText(glbSalvataggioTemporaneo)

                        ' 2. Cerca un eventuale file binario (.bin) appena esportato da Assimp
                        Dim pathBin As String = Path.ChangeExtension(glbSalvataggioTemporaneo, ".bin")
                        ' Only a .bin with the temporary file's base name is read and later
                        ' deleted.
                        Dim binaryData As Byte() = New Byte() {}
                        If File.Exists(pathBin) Then
                            binaryData = File.ReadAllBytes(pathBin)
                            ' The BIN chunk takes the place of the .bin deleted below, and a GLB
                            ' names its BIN chunk with a first buffer that has no "uri".
                            Dim gltfRadice As System.Text.Json.Nodes.JsonNode = System.Text.Json.Nodes.JsonNode.Parse(gltfJson)
                            gltfRadice("buffers")(0).AsObject().Remove("uri")
                            gltfJson = gltfRadice.ToJsonString()
                        End If

                        ' 3. Allinea a 4 byte il padding dell'header JSON e del chunk binario
                        Dim jsonBytes As Byte() = Encoding.UTF8.GetBytes(gltfJson)
                        ' These are the bytes needed to reach a multiple of 4. The outer Mod 4
                        ' turns an already aligned length into 0 instead of 4: 1001 bytes need 3,
                        ' 1004 need 0. The JSON chunk is padded with spaces so the text stays
                        ' valid JSON.
                        Dim jsonPaddingReq As Integer = (4 - (jsonBytes.Length Mod 4)) Mod 4
                        If jsonPaddingReq > 0 Then
                            Dim oldLen = jsonBytes.Length
                            Array.Resize(jsonBytes, oldLen + jsonPaddingReq)
                            For i = oldLen To jsonBytes.Length - 1
                                jsonBytes(i) = &H20 ' 0x20 (spazio standard richiesto per JSON)
                            Next
                        End If

                        ' The binary chunk gets the same alignment, padded with zeros. An empty
                        ' array stays empty, and no BIN chunk is written for it.
                        Dim binPaddingReq As Integer = (4 - (binaryData.Length Mod 4)) Mod 4
                        If binPaddingReq > 0 Then
                            Dim oldLen = binaryData.Length
                            Array.Resize(binaryData, oldLen + binPaddingReq)
                            For i = oldLen To binaryData.Length - 1
                                binaryData(i) = 0 ' 0x00 (padding binario nullo)
                            Next
                        End If

                        ' 4. Scrittura diretta dell'header esadecimale GLB 2.0
                        Using fs As New FileStream(percorsoSalvataggio, FileMode.Create, FileAccess.Write)
                            Using bw As New BinaryWriter(fs)
                                ' Header GLB (12 bytes)
                                bw.Write(&H46546C67UI) ' Magic "glTF" (0x46546C67)
                                bw.Write(2UI)          ' Versione GLB 2
                                ' Total length is the header plus each chunk's 8-byte header and
                                ' padded data. A 1001-byte JSON padded to 1004 with a 500-byte BIN
                                ' gives 12 + 8 + 1004 + 8 + 500 = 1532. The BIN part is added only
                                ' when a BIN chunk is actually written below.
                                Dim glbTotalSize As UInteger = CUInt(12 + 8 + jsonBytes.Length) ' 12 byte header + formato chunk (8 bytes)
                                If binaryData.Length > 0 Then glbTotalSize += CUInt(8 + binaryData.Length)
                                bw.Write(glbTotalSize)

                                ' Chunk JSON (0x4E4F534A = "JSON")
                                bw.Write(CUInt(jsonBytes.Length))
                                bw.Write(&H4E4F534AUI)
                                bw.Write(jsonBytes)

                                ' Chunk BIN (0x004E4942 = "BIN")
                                If binaryData.Length > 0 Then
                                    ' With no .bin data the file ends after the JSON chunk, and
                                    ' the total length above already leaves this chunk out.
                                    bw.Write(CUInt(binaryData.Length))
                                    bw.Write(&H4E4942UI) ' Magic "BIN"
                                    bw.Write(binaryData)
                                End If
                            End Using
                        End Using

                        ' Eliminazione e ripulitura dei file sorgente temporanei
                        File.Delete(glbSalvataggioTemporaneo)
                        If File.Exists(pathBin) Then File.Delete(pathBin)
                    Catch exConv As Exception
                        ' The error is wrapped so the outer handler shows the conversion failure
                        ' in the same dialog as any other export error.
                        Throw New Exception("La DLL non supporta GLB nativo e la conversione guidata è fallita: " & exConv.Message)
                    End Try
                End If

                MessageBox.Show("Modello esportato correttamente in:" & vbCrLf & percorsoSalvataggio, "Esportazione Completata", MessageBoxButton.OK, MessageBoxImage.Information)

            Catch ex As Exception
                ' Se la DLL non supporta quel formato specifico in scrittura o la conversione fallisce
                MessageBox.Show("Errore durante l'esportazione del file: " & vbCrLf & ex.Message, "Errore di Salvataggio", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ' Risolve un percorso rispetto alla cartella indicata, solo se resta al suo interno
    Private Function PercorsoInCartella(cartellaBase As String, percorso As String) As String
        ' Returns Nothing for empty input, for paths that leave the base folder, and for paths
        ' that Path rejects. Callers treat Nothing as "not found".
        If String.IsNullOrEmpty(cartellaBase) OrElse String.IsNullOrEmpty(percorso) Then Return Nothing
        Try
            Dim baseCompleta As String = Path.GetFullPath(cartellaBase)
            ' The trailing separator stops "C:\Model" from matching a sibling such as
            ' "C:\Model2\tex.png" in the prefix test.
            If Not baseCompleta.EndsWith(Path.DirectorySeparatorChar.ToString()) Then baseCompleta &= Path.DirectorySeparatorChar
            ' Path.Combine returns the second argument when it is rooted, so absolute texture
            ' paths go through the same prefix test. With base "C:\m\", "..\t.png" resolves to
            ' "C:\t.png" and is rejected.
            Dim percorsoCompleto As String = Path.GetFullPath(Path.Combine(baseCompleta, percorso.Replace("/", "\")))
            ' The comparison is case-insensitive, as Windows file names are.
            If percorsoCompleto.StartsWith(baseCompleta, StringComparison.OrdinalIgnoreCase) Then Return percorsoCompleto
        Catch
        End Try
        Return Nothing
    End Function

    ' Azione legata al tasto "Esci Rapidamente" nel menu destro del programma
    Private Sub BtnChiudi_Click(sender As Object, e As RoutedEventArgs)
        ' Simula la pressione del tasto X di chiusura della finestra
        Me.Close()
    End Sub

    Private Sub BtnApriFile_Click(sender As Object, e As RoutedEventArgs)
        Dim openDialog As New OpenFileDialog()
        openDialog.Filter = "File 3D (*.obj;*.fbx;*.dae;*.stl;*.gltf;*.glb;*.ply;*.3ds)|*.obj;*.fbx;*.dae;*.stl;*.gltf;*.glb;*.ply;*.3ds;*.dxf;*.3mf;*.ifc;*.ase|Tutti i file (*.*)|*.*"

        If openDialog.ShowDialog() = True Then
            ' Ingresso in modalità di caricamento
            Me.TxtStato.Text = "Caricamento in corso: " & System.IO.Path.GetFileName(openDialog.FileName)

            ' Svuoto i contenitori precedenti
            ContenitoreModello.Content = Nothing
            ContenitoreSelezione.Content = Nothing

            Try
                ' Caricamento tramite l'integrazione della potente libreria AssimpNet
                Dim percorsoFile As String = openDialog.FileName
                Dim estensione As String = System.IO.Path.GetExtension(percorsoFile).ToLowerInvariant()
                Dim modelloImportato As Model3DGroup

                ' I file FBX/GLTF/GLB passano dal caricamento con ricerca estesa delle texture (anche incorporate)
                If estensione <> ".fbx" And estensione <> ".gltf" And estensione <> ".glb" Then
                    modelloImportato = CaricaModelloConAssimp(openDialog.FileName)
                Else
                    MessageBox.Show("Estensione: " & estensione)
                    modelloImportato = CaricaModelloConTextureIncorporate(openDialog.FileName)
                End If

                ContenitoreModello.Content = modelloImportato

                ' Centra la telecamera interpolata sul modello appena caricato
                Me.Visualizzatore3D.ZoomExtents()
                Me.TxtStato.Text = "Modello caricato: " & System.IO.Path.GetFileName(openDialog.FileName)
            Catch ex As Exception
                MessageBox.Show("Errore durante il parsing del file 3D: " & ex.Message, "Errore", MessageBoxButton.OK, MessageBoxImage.Error)
                Me.TxtStato.Text = "Errore di caricamento."
            End Try
        End If
    End Sub

    ' =================================================================
    ' PARSING E ESTRAZIONE 3D DELLE GEOMETRIE VIA ASSIMPNET
    ' =================================================================

    Private Function CaricaModelloConTextureIncorporate(percorsoFile As String) As Model3DGroup
        Dim groupOutput As New Model3DGroup()
        Dim directoryBase As String = System.IO.Path.GetDirectoryName(percorsoFile)

        Dim totaleVertici As Integer = 0
        Dim totalePoligoni As Integer = 0

        Using context As New Assimp.AssimpContext()
            ' Triangulate turns polygon faces into three-index faces. GenerateNormals adds normals
            ' only where the file has none. V is flipped to the top-left texture origin WPF uses
            ' only in the WPF mesh, so the stored scene keeps the file's UVs for export.
            Dim opzioniPostProcessing = Assimp.PostProcessSteps.Triangulate Or
                                        Assimp.PostProcessSteps.GenerateNormals

            Dim assimpScene As Assimp.Scene = context.ImportFile(percorsoFile, opzioniPostProcessing)

            ' If no scene or no meshes come back, an empty group is returned and the stored scene
            ' is still replaced. A Nothing scene then makes export refuse.
            If assimpScene IsNot Nothing AndAlso assimpScene.HasMeshes Then
                For Each meshAssimp As Assimp.Mesh In assimpScene.Meshes
                    totaleVertici += meshAssimp.VertexCount
                    totalePoligoni += meshAssimp.FaceCount

                    ' Traduzione dinamica dei vertici dalla mesh 3D corrente
                    Dim meshWpf As New MeshGeometry3D()

                    If meshAssimp.HasVertices Then
                        For Each v As Assimp.Vector3D In meshAssimp.Vertices
                            meshWpf.Positions.Add(New System.Windows.Media.Media3D.Point3D(v.X, v.Y, v.Z))
                        Next
                    End If

                    ' Caricamento delle coordinate texture UV se disponibili
                    If meshAssimp.HasTextureCoords(0) Then
                        ' Only UV channel 0 is used, and its third component is discarded.
                        For Each uv As Assimp.Vector3D In meshAssimp.TextureCoordinateChannels(0)
                            meshWpf.TextureCoordinates.Add(New System.Windows.Point(uv.X, 1 - uv.Y))
                        Next
                    End If

                    ' Caricamento dei normali
                    If meshAssimp.HasNormals Then
                        For Each n As Assimp.Vector3D In meshAssimp.Normals
                            meshWpf.Normals.Add(New System.Windows.Media.Media3D.Vector3D(n.X, n.Y, n.Z))
                        Next
                    End If

                    If meshAssimp.HasFaces Then
                        For Each face As Assimp.Face In meshAssimp.Faces
                            ' Points and lines keep one or two indices after Triangulate and are
                            ' skipped here, so the drawn triangles can be fewer than FaceCount.
                            If face.IndexCount = 3 Then
                                meshWpf.TriangleIndices.Add(face.Indices(0))
                                meshWpf.TriangleIndices.Add(face.Indices(1))
                                meshWpf.TriangleIndices.Add(face.Indices(2))
                            End If
                        Next
                    End If

                    ' Componi il materiale del modello (cerca texture se assegnata)
                    Dim wpfMaterial As System.Windows.Media.Media3D.Material = New System.Windows.Media.Media3D.DiffuseMaterial(System.Windows.Media.Brushes.DarkGray)

                    ' A negative index means no material, and the mesh keeps the dark grey
                    ' default.
                    If assimpScene.HasMaterials AndAlso meshAssimp.MaterialIndex >= 0 Then
                        Dim matAssimp As Assimp.Material = assimpScene.Materials(meshAssimp.MaterialIndex)

                        ' ========================================================================
                        ' SCANSIONE AVANZATA MULTI-TIPO DELLE TEXTURE
                        ' Cerca texture diffusa, principale, specchio o caricata legacy (tutte le versioni)
                        ' ========================================================================
                        Dim foundTexture As Boolean = False
                        Dim selectedTextureSlot As Assimp.TextureSlot = Nothing

                        ' Scansiona dinamicamente tutti i tipi definiti nell'enum di Assimp per trovare l'array texture popolato
                        For Each texType As Assimp.TextureType In [Enum].GetValues(GetType(Assimp.TextureType))
                            Dim slots As Assimp.TextureSlot() = matAssimp.GetMaterialTextures(texType)
                            If slots IsNot Nothing AndAlso slots.Length > 0 Then
                                selectedTextureSlot = slots(0)
                                foundTexture = True
                                Exit For
                            End If
                        Next

                        ' Accesso compatibile ai campi pubblici della versione originale se il ciclo non trova nulla
                        If Not foundTexture AndAlso matAssimp.HasTextureDiffuse Then
                            selectedTextureSlot = matAssimp.TextureDiffuse
                            foundTexture = True
                        End If

                        Dim bitmapTexture As BitmapImage = Nothing

                        If foundTexture Then
                            Dim texturePath As String = selectedTextureSlot.FilePath

                            ' CASO A: Texture Incorporata (Inizia con '*' nel formato Assimp, es. "*0", "*1")
                            If texturePath.StartsWith("*") Then
                                Dim embeddedIndex As Integer
                                If Integer.TryParse(texturePath.Substring(1), embeddedIndex) Then
                                    If assimpScene.HasTextures AndAlso embeddedIndex < assimpScene.TextureCount Then
                                        Dim assimpEmbTex As Assimp.EmbeddedTexture = assimpScene.Textures(embeddedIndex)
                                        ' Only compressed embedded images are decoded. Raw texel
                                        ' data is skipped and falls to the fallback below.
                                        If assimpEmbTex.IsCompressed Then
                                            Try
                                                Using ms As New System.IO.MemoryStream(assimpEmbTex.CompressedData)
                                                    bitmapTexture = New BitmapImage()
                                                    bitmapTexture.BeginInit()
                                                    bitmapTexture.StreamSource = ms
                                                    ' OnLoad decodes the whole stream during EndInit,
                                                    ' which lets the MemoryStream be disposed right
                                                    ' after.
                                                    bitmapTexture.CacheOption = BitmapCacheOption.OnLoad
                                                    bitmapTexture.EndInit()
                                                    ' A frozen bitmap is immutable and can be shared
                                                    ' across threads.
                                                    bitmapTexture.Freeze() ' Thread safe per WPF
                                                End Using
                                            Catch exEmb As Exception
                                                ' Ignora errori durante la lettura dei bitmap incorporati corrotti
                                                bitmapTexture = Nothing
                                            End Try
                                        End If
                                    End If
                                End If
                            Else
                                ' CASO B: Texture Esterna su File System, cercata nella stessa cartella del modello 3D
                                Dim percorsoTexture As String = System.IO.Path.Combine(directoryBase, System.IO.Path.GetFileName(texturePath))

                                If File.Exists(percorsoTexture) Then
                                    Try
                                        bitmapTexture = New BitmapImage()
                                        bitmapTexture.BeginInit()
                                        bitmapTexture.UriSource = New Uri(percorsoTexture, UriKind.Absolute)
                                        bitmapTexture.CacheOption = BitmapCacheOption.OnLoad
                                        bitmapTexture.EndInit()
                                        bitmapTexture.Freeze()
                                    Catch exBmp As Exception
                                        ' Ignora errori nel caricamento della texture su file
                                        bitmapTexture = Nothing
                                    End Try
                                End If
                            End If
                        End If

                        ' ========================================================================
                        ' FALLBACK UNIVERSALE ALLE TEXTURE INCORPORATE DEL FILE (ESSENZIALE PER GLB)
                        ' Se lo slot texture del materiale non porta a un'immagine, controlliamo se il file
                        ' è un GLB/GLTF contenente texture embed ("*0", "*1"...) prese dalla collection globale!
                        ' A material without a texture slot keeps its colour below.
                        ' ========================================================================
                        If foundTexture AndAlso bitmapTexture Is Nothing AndAlso assimpScene.HasTextures AndAlso assimpScene.TextureCount > 0 Then
                            ' Legge la prima immagine incorporata presente nel file GLB
                            Dim assimpEmbTex As Assimp.EmbeddedTexture = assimpScene.Textures(0)
                            If assimpEmbTex.IsCompressed Then
                                Try
                                    Using ms As New System.IO.MemoryStream(assimpEmbTex.CompressedData)
                                        bitmapTexture = New BitmapImage()
                                        bitmapTexture.BeginInit()
                                        bitmapTexture.StreamSource = ms
                                        bitmapTexture.CacheOption = BitmapCacheOption.OnLoad
                                        bitmapTexture.EndInit()
                                        bitmapTexture.Freeze()
                                    End Using
                                Catch ex As Exception
                                    bitmapTexture = Nothing
                                End Try
                            End If
                        End If

                        ' Applica il materiale di distribuzione (con textures) o crea un grigio standard
                        If bitmapTexture IsNot Nothing Then
                            Dim brushTexture As New System.Windows.Media.ImageBrush(bitmapTexture)
                            wpfMaterial = New System.Windows.Media.Media3D.DiffuseMaterial(brushTexture)
                        Else
                            ' Fallback colore se non c'è immagine, ma c'è un colore materiale standard generico
                            Dim matColor As Assimp.Color4D = matAssimp.ColorDiffuse
                            ' Pure black counts as "no colour" and keeps the dark grey default.
                            If matColor.R <> 0.0F OrElse matColor.G <> 0.0F OrElse matColor.B <> 0.0F Then
                                ' Components are expected in 0..1. CByte rounds half to even, so
                                ' 0.5 * 255 = 127.5 gives 128, and a product above 255 overflows
                                ' and aborts the whole load.
                                Dim wpfColor As System.Windows.Media.Color = System.Windows.Media.Color.FromArgb(
                                    CByte(matColor.A * 255),
                                    CByte(matColor.R * 255),
                                    CByte(matColor.G * 255),
                                    CByte(matColor.B * 255))
                                Dim brushColore As New SolidColorBrush(wpfColor)
                                wpfMaterial = New System.Windows.Media.Media3D.DiffuseMaterial(brushColore)
                            End If
                        End If
                    End If

                    ' Assembla la mesh definitiva
                    Dim geoModel As New System.Windows.Media.Media3D.GeometryModel3D(meshWpf, wpfMaterial)
                    ' The same material on the back keeps open meshes and faces with reversed
                    ' winding visible.
                    geoModel.BackMaterial = wpfMaterial

                    ' Aggiunge il componente al gruppo della scena
                    groupOutput.Children.Add(geoModel)
                Next
                Me.TxtVertici.Text = "Vertici: " & totaleVertici.ToString("N0")
                Me.TxtPoligoni.Text = "Poligoni: " & totalePoligoni.ToString("N0")
            End If

            ' Memorizza la scena per l'esportazione
            scenaCorrente = assimpScene
            directoryModelloCorrente = directoryBase

        End Using

        Return groupOutput
    End Function

    Private Function CaricaModelloConAssimp(percorsoFile As String) As Model3DGroup
        Dim groupOutput As New Model3DGroup()
        Dim directoryBase As String = System.IO.Path.GetDirectoryName(percorsoFile)

        Dim totaleVertici As Integer = 0
        Dim totalePoligoni As Integer = 0

        Using context As New Assimp.AssimpContext()
            Dim opzioniPostProcessing = Assimp.PostProcessSteps.Triangulate Or
                                        Assimp.PostProcessSteps.GenerateNormals

            Dim assimpScene As Assimp.Scene = context.ImportFile(percorsoFile, opzioniPostProcessing)

            ' Unlike CaricaModelloConTextureIncorporate, a file without meshes is rejected with an
            ' exception before the stored scene is replaced.
            If assimpScene IsNot Nothing AndAlso assimpScene.HasMeshes Then
                For Each meshAssimp As Assimp.Mesh In assimpScene.Meshes
                    totaleVertici += meshAssimp.VertexCount
                    totalePoligoni += meshAssimp.FaceCount

                    Dim meshWpf As New MeshGeometry3D()

                    If meshAssimp.HasVertices Then
                        For Each v As Assimp.Vector3D In meshAssimp.Vertices
                            meshWpf.Positions.Add(New System.Windows.Media.Media3D.Point3D(v.X, v.Y, v.Z))
                        Next
                    End If

                    If meshAssimp.HasTextureCoords(0) Then
                        For Each uv As Assimp.Vector3D In meshAssimp.TextureCoordinateChannels(0)
                            meshWpf.TextureCoordinates.Add(New System.Windows.Point(uv.X, 1 - uv.Y))
                        Next
                    End If

                    If meshAssimp.HasFaces Then
                        For Each face As Assimp.Face In meshAssimp.Faces
                            If face.IndexCount = 3 Then
                                meshWpf.TriangleIndices.Add(face.Indices(0))
                                meshWpf.TriangleIndices.Add(face.Indices(1))
                                meshWpf.TriangleIndices.Add(face.Indices(2))
                            End If
                        Next
                    End If

                    ' Normali solitamente intoccati (sia per validità del modello che costruzione)
                    If meshAssimp.HasNormals Then
                        For Each n As Assimp.Vector3D In meshAssimp.Normals
                            meshWpf.Normals.Add(New System.Windows.Media.Media3D.Vector3D(n.X, n.Y, n.Z))
                        Next
                    End If

                    Dim wpfMaterial As System.Windows.Media.Media3D.Material = New System.Windows.Media.Media3D.DiffuseMaterial(New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.LightGray))

                    ' Prende il percorso dichiarato nel file e lo adatta al computer locale
                    If meshAssimp.MaterialIndex >= 0 AndAlso assimpScene.HasMaterials Then
                        Dim assimpMat = assimpScene.Materials(meshAssimp.MaterialIndex)
                        If assimpMat.HasTextureDiffuse Then
                            Dim textureSlot = assimpMat.TextureDiffuse
                            ' Estrae il riferimento testuale grezzo o il nome pulito del file associato
                            Dim textureRaw As String = textureSlot.FilePath
                            Dim pureFileName As String = System.IO.Path.GetFileName(textureRaw.Replace("/", "\"))

                            ' Ricerca canonica nella cartella del modello
                            Dim possiblePath1 As String = System.IO.Path.Combine(directoryBase, pureFileName)
                            ' Ricerca strutturata per cartella 'textures' (standard FBX)
                            Dim possiblePath2 As String = System.IO.Path.Combine(directoryBase, "textures", pureFileName)
                            ' Ricerca sul percorso assoluto/relativo originario testo
                            Dim possiblePath3 As String = If(PercorsoInCartella(directoryBase, textureRaw), "")
                            ' Ricerca universale abbreviata
                            Dim possiblePath4 As String = System.IO.Path.Combine(directoryBase, "tex", pureFileName)

                            ' Candidates are checked in order: model folder, "textures" subfolder,
                            ' the stored path if it stays inside the model folder, then "tex"
                            ' subfolder. The first that exists wins.
                            Dim foundTexturePath As String = ""
                            If System.IO.File.Exists(possiblePath1) Then foundTexturePath = possiblePath1
                            If foundTexturePath = "" AndAlso System.IO.File.Exists(possiblePath2) Then foundTexturePath = possiblePath2
                            ' An empty string makes File.Exists return False, so a stored path
                            ' leading outside the model folder is simply skipped.
                            If foundTexturePath = "" AndAlso System.IO.File.Exists(possiblePath3) Then foundTexturePath = possiblePath3
                            If foundTexturePath = "" AndAlso System.IO.File.Exists(possiblePath4) Then foundTexturePath = possiblePath4

                            If Not String.IsNullOrEmpty(foundTexturePath) Then
                                Try
                                    ' Carica fisicamente la texture estraendola dal percorso scoperto
                                    Dim bitmapImage As New System.Windows.Media.Imaging.BitmapImage()
                                    bitmapImage.BeginInit()
                                    bitmapImage.UriSource = New System.Uri(foundTexturePath)
                                    ' Carica l'immagine completamente in memoria e rilascia il file
                                    bitmapImage.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
                                    bitmapImage.EndInit()

                                    ' Inserisce l'immagine estratta nel pennello componendone la pittura 3D
                                    Dim imageBrush As New System.Windows.Media.ImageBrush(bitmapImage)
                                    wpfMaterial = New System.Windows.Media.Media3D.DiffuseMaterial(imageBrush)
                                Catch exMesh As Exception
                                    ' Fallbacka silenziosamente applicando un default grigio in caso di errori di decodifica estrema
                                End Try
                            End If
                        End If
                    End If

                    Dim geoModel As New System.Windows.Media.Media3D.GeometryModel3D(meshWpf, wpfMaterial)
                    geoModel.BackMaterial = wpfMaterial

                    groupOutput.Children.Add(geoModel)
                Next

                ' Aggiorna le statistiche del modello nell'interfaccia
                Me.TxtVertici.Text = "Vertici: " & totaleVertici.ToString("N0")
                Me.TxtPoligoni.Text = "Poligoni: " & totalePoligoni.ToString("N0")
            Else
                ' Eccezione sintetica nel caso non esistano elementi geometrici leggibili al suo interno
                Throw New Exception("Il file non contiene mesh geometriche valide.")
            End If

            scenaCorrente = assimpScene
            directoryModelloCorrente = directoryBase

        End Using

        Return groupOutput
    End Function

    ' =================================================================
    ' INTERAZIONE ED EVENTI DI SELEZIONE TRIANGOLI 3D (RAYCASTING)
    ' =================================================================
    Private Sub Visualizzatore3D_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ' Rileva il clic sinistro del mouse per verificare un hit-test sulle geometrie 3D visibili nel viewport
        If e.ChangedButton = MouseButton.Left Then
            Dim locazioneMouse As Point = e.GetPosition(Visualizzatore3D)

            ' Lancio del raggio (Raycasting nativo WPF) con rilevamento delle primitive geometriche hit
            Dim risultatoHit = VisualTreeHelper.HitTest(Visualizzatore3D, locazioneMouse)
            ' Only hits on a MeshGeometry3D give a result. Anything else, including empty space,
            ' takes the reset branch below.
            Dim hitTestMesh3D As RayMeshGeometry3DHitTestResult = TryCast(risultatoHit, RayMeshGeometry3DHitTestResult)

            ' Azzera immediatamente la forma del triangolo selezionata precedentemente dal contenitore 3D
            ContenitoreSelezione.Content = Nothing

            If hitTestMesh3D IsNot Nothing Then
                ' Ottenimento puntuale delle informazioni richieste per ciascun hit 3D
                Dim indicePrimoVertice As Integer = hitTestMesh3D.VertexIndex1
                Dim indiceSecondoVertice As Integer = hitTestMesh3D.VertexIndex2
                Dim indiceTerzoVertice As Integer = hitTestMesh3D.VertexIndex3

                ' Calcolo dell'indice del poligono selezionato
                ' VertexIndex1 \ 3 holds only for a mesh without TriangleIndices; an indexed mesh
                ' may share vertices, so its triangle is the one whose three indices were hit.
                Dim indicePoligono As Integer = hitTestMesh3D.VertexIndex1 \ 3
                Dim indiciTriangoli As Int32Collection = hitTestMesh3D.MeshHit.TriangleIndices
                For t As Integer = 0 To indiciTriangoli.Count - 3 Step 3
                    If indiciTriangoli(t) = indicePrimoVertice AndAlso indiciTriangoli(t + 1) = indiceSecondoVertice AndAlso indiciTriangoli(t + 2) = indiceTerzoVertice Then
                        indicePoligono = t \ 3
                        Exit For
                    End If
                Next

                ' Visualizzazione dei risultati in forma testuale
                Me.TxtSelezionato.Text = $"Triangolo Cliccato: #{indicePoligono} (Vertici: {indicePrimoVertice}, {indiceSecondoVertice}, {indiceTerzoVertice})"

                ' Recupero delle coordinate spaziali del punto di intersezione esatto sulla mesh 3D
                Dim coordinataStrutturaColpita As Media3D.Point3D = hitTestMesh3D.PointHit
                ' PointHit is in the hit model's coordinates, and the loaders set no Transform on
                ' their models.
                Me.TxtCoordinateXYZ.Text = $"Coordinate XYZ: (X: {coordinataStrutturaColpita.X.ToString("F3")}, Y: {coordinataStrutturaColpita.Y.ToString("F3")}, Z: {coordinataStrutturaColpita.Z.ToString("F3")})"

                Dim meshSelezionata As MeshGeometry3D = hitTestMesh3D.MeshHit

                If meshSelezionata IsNot Nothing Then
                    Dim contenitoreForma As New MeshGeometry3D()

                    ' Estrae i 3 punti del triangolo dalla geometria
                    Dim pMesh1 As Media3D.Point3D = meshSelezionata.Positions(indicePrimoVertice)
                    Dim pMesh2 As Media3D.Point3D = meshSelezionata.Positions(indiceSecondoVertice)
                    Dim pMesh3 As Media3D.Point3D = meshSelezionata.Positions(indiceTerzoVertice)

                    ' Effettua il calcolo dell'area con il prodotto vettoriale degli spigoli
                    Dim vettoreU As New Media3D.Vector3D(pMesh2.X - pMesh1.X, pMesh2.Y - pMesh1.Y, pMesh2.Z - pMesh1.Z)
                    Dim vettoreV As New Media3D.Vector3D(pMesh3.X - pMesh1.X, pMesh3.Y - pMesh1.Y, pMesh3.Z - pMesh1.Z)

                    ' Prodotto vettoriale per l'area base: L = ||U x V|| (Lunghezza vettoriale = Area raddoppiata)
                    Dim vettoreProdottoCrociato As Media3D.Vector3D = Media3D.Vector3D.CrossProduct(vettoreU, vettoreV)
                    ' With points (0,0,0), (2,0,0) and (0,3,0): U = (2,0,0), V = (0,3,0), U x V =
                    ' (0,0,6), length 6, area 3. A degenerate triangle gives 0.
                    Dim areaTriangolareCalcolata As Double = vettoreProdottoCrociato.Length / 2.0

                    ' Visualizza l'area con 4 decimali
                    Me.TxtAreaTriangolo.Text = $"Area Poligono: {areaTriangolareCalcolata.ToString("F4")} unità²"

                    ' Mostra la forma specifica del poligono selezionato evidenziandolo nella viewport
                    contenitoreForma.Positions.Add(pMesh1)
                    contenitoreForma.Positions.Add(pMesh2)
                    contenitoreForma.Positions.Add(pMesh3)

                    contenitoreForma.TriangleIndices.Add(0)
                    contenitoreForma.TriangleIndices.Add(1)
                    contenitoreForma.TriangleIndices.Add(2)

                    ' Copia le normali identiche ai vertici originali per mantenere la stessa illuminazione
                    If meshSelezionata.Normals.Count > indiceTerzoVertice Then
                        contenitoreForma.Normals.Add(meshSelezionata.Normals(indicePrimoVertice))
                        contenitoreForma.Normals.Add(meshSelezionata.Normals(indiceSecondoVertice))
                        contenitoreForma.Normals.Add(meshSelezionata.Normals(indiceTerzoVertice))
                    End If

                    ' Applica una pittura colorata rossa foto-riflettente
                    Dim contenitoreRilievo As New MaterialGroup()
                    ' The emissive layer does not depend on the lights, so the highlight stays
                    ' visible even with intensity at 0.
                    contenitoreRilievo.Children.Add(New DiffuseMaterial(System.Windows.Media.Brushes.Red))
                    contenitoreRilievo.Children.Add(New EmissiveMaterial(System.Windows.Media.Brushes.DarkRed))

                    Dim geometriaPoligono As New GeometryModel3D(contenitoreForma, contenitoreRilievo)
                    ' The back material lets the highlight show from either side of the triangle.
                    geometriaPoligono.BackMaterial = contenitoreRilievo

                    ' Posiziona la forma rilevata nel contenitore di selezione della scena 3D
                    ContenitoreSelezione.Content = geometriaPoligono
                End If
            Else
                ' Nessuna geometria rilevata: ripristina i testi di selezione, coordinate e area
                Me.TxtSelezionato.Text = "Triangolo Cliccato: Nessuno"
                Me.TxtCoordinateXYZ.Text = "Coordinate XYZ: (X: 0.00, Y: 0.00, Z: 0.00)"
                Me.TxtAreaTriangolo.Text = "Area Poligono: 0.00 unità²"
            End If
        End If
    End Sub

    ' =================================================================
    ' FUNZIONALITÀ: Salvataggio reale su disco dello schermo 3D catturato
    ' =================================================================
    Private Sub BtnScreenshot_Click(sender As Object, e As RoutedEventArgs)
        Dim saveDialog As New Microsoft.Win32.SaveFileDialog()

        ' Configurazione della finestra di dialogo per impostare il formato di output immagine bitmap
        saveDialog.Filter = "Immagine PNG (*.png)|*.png"
        saveDialog.FileName = "Screenshot_Modello_3D.png"
        saveDialog.Title = "Salva Screenshot Vista 3D"

        If saveDialog.ShowDialog() = True Then
            Try
                ' Richiede il salvataggio immediato utilizzando il rendering del contenitore WPF HelixViewport3D
                Me.Visualizzatore3D.Export(saveDialog.FileName)
                MessageBox.Show("Screenshot salvato con successo!", "Operazione Completata", MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As Exception
                MessageBox.Show("Errore durante il salvataggio dello screenshot: " & ex.Message, "Errore", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub


    Private Sub SldLuci_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        ' Aggiorna l'etichetta della percentuale
        If Me.TxtLuciValore IsNot Nothing AndAlso Me.LucePrimaria IsNot Nothing AndAlso Me.LuceSecondaria IsNot Nothing Then
            Dim percentuale As Double = e.NewValue / 100.0

            ' Modifica la percentuale testuale UI
            Me.TxtLuciValore.Text = $"Luce: {Math.Round(e.NewValue)}%"

            ' Modifica effettiva dell'intensità monitorando fedelmente gli scalari RGB
            Dim valoreCanaleRGB As Byte = CByte(255 * percentuale)
            ' Both lights become grey, replacing any tint from the colour sliders. The colour
            ' sliders in turn set full brightness, so whichever control moved last decides.
            Me.LucePrimaria.Color = System.Windows.Media.Color.FromRgb(valoreCanaleRGB, valoreCanaleRGB, valoreCanaleRGB)
            ' 102 is the 0x66 grey LuceSecondaria starts with in the XAML, so 100% restores the
            ' starting lights.
            Dim lucePiuOscura As Byte = CByte(102 * percentuale)
            Me.LuceSecondaria.Color = System.Windows.Media.Color.FromRgb(lucePiuOscura, lucePiuOscura, lucePiuOscura)
        End If
    End Sub


    ' Gestione dell'evento di chiusura della finestra
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Mostra il messaggio di avviso standard al click della X
        Dim esito As MessageBoxResult = MessageBox.Show("Sei sicuro di voler uscire dal programma?", "Conferma Uscita", MessageBoxButton.YesNo, MessageBoxImage.Question)

        ' Se il cliccato è "No", blocca l'evento di chiusura
        If esito = MessageBoxResult.No Then
            ' Cancelling keeps the window open. This handler also runs for Me.Close in
            ' BtnChiudi_Click, so that button asks too.
            e.Cancel = True
        End If

    End Sub

    ' =================================================================
    ' FUNZIONALITÀ: Cambiamento e Tinitura Dinamica delle Luci della Scena
    ' =================================================================
    Private Sub CboTonalitaLuci_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Rileva al caricamento iniziale se gli elementi sono caricati
        If Me.LucePrimaria Is Nothing OrElse Me.SldColoreR Is Nothing Then Return

        ' SelectedIndex="1" in the XAML raises this during InitializeComponent before the sliders
        ' exist. The guard above returns then, so the neutral preset is not applied at startup and
        ' the lights start white. Matching is on the displayed text, so renaming an item breaks
        ' its preset.
        Dim itemScelto As ComboBoxItem = CType(Me.CboTonalitaLuci.SelectedItem, ComboBoxItem)

        ' Modifica interattivamente i cursori RGB come riflesso indicato all'utente
        If itemScelto.Content.ToString().Contains("Calda") Then
            ' Each assignment raises SldColore_ValueChanged, so the lights pass through mixed
            ' colours and end on all three new values.
            Me.SldColoreR.Value = 255
            Me.SldColoreG.Value = 197
            Me.SldColoreB.Value = 143
        ElseIf itemScelto.Content.ToString().Contains("Neutra") Then
            Me.SldColoreR.Value = 255
            Me.SldColoreG.Value = 244
            Me.SldColoreB.Value = 229
        ElseIf itemScelto.Content.ToString().Contains("Fredda") Then
            Me.SldColoreR.Value = 201
            Me.SldColoreG.Value = 226
            Me.SldColoreB.Value = 255
        End If
    End Sub

    ' Gestisce la modifica manuale dei cursori colore RGB
    Private Sub SldColore_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        ' The lights are declared after all sliders in the XAML, so once they exist every slider
        ' does too. The Value="255" calls made before that are skipped.
        If Me.LucePrimaria Is Nothing OrElse Me.LuceSecondaria Is Nothing Then Return

        ' Estrae i nuovi byte dai cursori WPF
        Dim bR As Byte = CByte(SldColoreR.Value)
        Dim bG As Byte = CByte(SldColoreG.Value)
        Dim bB As Byte = CByte(SldColoreB.Value)

        ' Aggiorna all'istante il colore della luce principale della Viewport
        Me.LucePrimaria.Color = System.Windows.Media.Color.FromRgb(bR, bG, bB)

        ' La luce secondaria segue al 40% la colorazione della luce principale
        ' With the warm preset 255, 197, 143 the secondary light gets 102, 79, 57, which is 40%
        ' rounded. A value of 255 gives the 102 grey it starts with.
        Me.LuceSecondaria.Color = System.Windows.Media.Color.FromRgb(CByte(bR * 0.4), CByte(bG * 0.4), CByte(bB * 0.4))
    End Sub

End Class
