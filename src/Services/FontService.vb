' Loads two TrueType fonts embedded as manifest resources into one shared PrivateFontCollection
' and builds Font objects from them, falling back to installed system fonts. LoadCustomFont has to
' run before the two Create methods can use the embedded families. Until then, or when a load
' fails, the family fields stay Nothing and the factories return the fallback font. Errors are
' written to the console instead of being thrown.
Imports System.Drawing.Text
Imports System.IO

Namespace Services
    Public Class FontService
        ''' <summary>
        ''' Shared, so the collection and the families taken from it stay reachable for the life of
        ''' the process.
        ''' </summary>
        Private Shared privateFontCollection As PrivateFontCollection
        Private Shared agencyFontFamily As FontFamily
        Private Shared lcdFontFamily As FontFamily

        Public Shared Sub LoadCustomFont()
            Try
                ' A new collection is made on each call, and the two resources are added in this
                ' order because each load stores whatever family sits at the end of Families.
                privateFontCollection = New PrivateFontCollection()

                ' Charger AGENCYR
                LoadFontFromResource("JingleMachine.AGENCYR.TTF", agencyFontFamily)

                ' Charger BMREA
                LoadFontFromResource("JingleMachine.BMREA__.TTF", lcdFontFamily)

            Catch ex As Exception
                ' Only failures outside the two loads arrive here, since LoadFontFromResource
                ' catches its own errors.
                Console.WriteLine($"Erreur chargement polices: {ex.Message}")
            End Try
        End Sub

        ''' <summary>
        ''' ByRef lets the found family be written straight into the caller's shared field; when the
        ''' resource is missing or Families is empty, the field keeps its previous value.
        ''' </summary>
        Private Shared Sub LoadFontFromResource(resourceName As String, ByRef targetFamily As FontFamily)
            Try
                Using fontStream As Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)
                    If fontStream IsNot Nothing Then
                        ' VB array bounds are upper indexes, so a 40,000-byte resource gives a
                        ' buffer indexed 0 to 39,999.
                        Dim fontBytes As Byte() = New Byte(CInt(fontStream.Length) - 1) {}
                        fontStream.Read(fontBytes, 0, fontBytes.Length)

                        ' AddMemoryFont takes an unmanaged pointer, so the resource bytes are
                        ' first copied into CoTaskMem memory. The collection reads the font from
                        ' that memory whenever the family is used, so it is never freed.
                        Dim pointer As IntPtr = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(fontBytes.Length)
                        System.Runtime.InteropServices.Marshal.Copy(fontBytes, 0, pointer, fontBytes.Length)

                        privateFontCollection.AddMemoryFont(pointer, fontBytes.Length)

                        If privateFontCollection.Families.Length > 0 Then
                            targetFamily = privateFontCollection.Families(privateFontCollection.Families.Length - 1)
                            Console.WriteLine($"Police chargée: {targetFamily.Name}")
                        End If
                    Else
                        Console.WriteLine($"Erreur: Ressource {resourceName} non trouvée")
                    End If
                End Using
            Catch ex As Exception
                Console.WriteLine($"Erreur LoadFontFromResource: {ex.Message}")
            End Try
        End Sub

        ' Création de la police par défaut (AGENCYR)
        Public Shared Function CreateAgencyFont(size As Single, Optional style As FontStyle = FontStyle.Regular) As Font
            Try
                If agencyFontFamily IsNot Nothing Then
                    Return New Font(agencyFontFamily, size, style)
                End If
                Return New Font("Segoe UI", size, style)
            Catch ex As Exception
                ' The Font constructor throws when the family lacks the requested style, so that
                ' case also ends in the fallback font.
                Console.WriteLine($"Erreur création police: {ex.Message}")
                Return New Font("Segoe UI", size, style)
            End Try
        End Function

        ' Création de la police LCD (BMREA)
        Public Shared Function CreateLcdFont(size As Single, Optional style As FontStyle = FontStyle.Regular) As Font
            Try
                If lcdFontFamily IsNot Nothing Then
                    Return New Font(lcdFontFamily, size, style)
                End If
                ' Fallback monospace si la police LCD n'est pas dispo
                Return New Font("Consolas", size, style)
            Catch ex As Exception
                Console.WriteLine($"Erreur création police LCD: {ex.Message}")
                Return New Font("Consolas", size, style)
            End Try
        End Function

        Public Shared Function IsAgencyFontAvailable() As Boolean
            ' True once the AGENCYR load has set its field; it says nothing about the LCD family.
            Return agencyFontFamily IsNot Nothing
        End Function
    End Class
End Namespace
