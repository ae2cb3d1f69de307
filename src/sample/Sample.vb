Imports System.IO
Imports System.Xml
Imports System.Drawing
Imports System.Drawing.Imaging
Imports Innovatrics.IEngine

Namespace sample
Module Sample
    Sub Main()
        ' Redirect console output to file
        ' By default, output is directed to the login window, which disappears immediately 
        Try
            System.Windows.Forms.MessageBox.Show( _
                "This is a sample application using IDKit SDK. You can find program output in file output.txt.", _
                "IDKit SDK Sample")

            ' A path starting with a backslash but no drive letter is rooted on the current drive.
            Dim dir As String = "\Program Files\IDKit\Samples\VB\"
            Console.SetOut(New StreamWriter(dir & "output.txt"))

            Console.WriteLine("Initializing IDKit SDK.")

            ' Get IDKit class instance, which is used for most operations.
            Dim iengine As IDKit = IDKit.GetInstance()

            ' Create fingerprint data from image
            Console.WriteLine("Loading image fp1.bmp.")
            Dim datadir As String = "\Program Files\IDKit\Samples\Data\"
            Dim bmp As New Bitmap(datadir & "fp1.bmp")
            Dim fp As New Fingerprint(bmp)

            ' Create user record and add new fingerprint
            Dim user As New User()
            user.Add(fp)

            ' Store fingerprint data in byte array
            Dim tmpl() As Byte = user.ExportTemplate(TemplateFormat.IENGINE)
            Console.WriteLine("Extracted fingerprint template {0} bytes long.", tmpl.Length)

            ' Create second user
            Console.WriteLine("Creating second user from image fp12.bmp.")
            Dim user2 As New User()
            user2.Add(New Fingerprint(New Bitmap(datadir & "fp12.bmp")))

            ' Try to match first user against second
            Dim result1 As MatchResult = iengine.Match(user, user2)
            If result1.Valid Then
                Console.WriteLine("Fingerprints fp1.bmp and fp12.bmp match with similarity score {0}.", result1.Score)
            Else
                Console.WriteLine("Fingerprints fp1.bmp and fp12.bmp don't match.")
            End If

            ' Create database file "idkit.db" and connect
            Console.WriteLine("Opening database idkit.db.")
            ' Connect must come before ClearDatabase, RegisterUser, Find and GetUser, which all
            ' act on the connected database.
            iengine.Connect(dir & "idkit.db")

            ' Delete all fingerprints from database
            iengine.ClearDatabase()

            ' Create user "Bill Gates" with two fingerprints
            user = New User()
            ' Positions are given here so the match report can name the finger; the probe prints
            ' carry none.
            user.Add(New Fingerprint(New Bitmap(datadir & "fp11.bmp"), FingerPosition.LEFT_INDEX))
            user.Add(New Fingerprint(New Bitmap(datadir & "fp12.bmp"), FingerPosition.RIGHT_INDEX))
            Console.WriteLine("Created user containing {0} fingerprints.", user.Fingerprints.Count)
            Console.WriteLine("Finger positions of the two fingerprints are {0} and {1}.", _
             user.Fingerprints(0).Position.ToString(), user.Fingerprints(1).Position.ToString())

            ' Add custom data to user record
            Dim doc As New XmlDocument()
            doc.AppendChild(doc.CreateElement("user"))
            With doc.DocumentElement
                .SetAttribute("name", "Bill Gates")
                .SetAttribute("SSN", "123-45-6789")
                .SetAttribute("address", "Redmont")
            End With
            Dim ms As New System.IO.MemoryStream()
            doc.Save(ms)
            ' With no XML declaration, Save writes UTF-8, which is why the echo below decodes
            ' CustomData as UTF-8.
            user.CustomData = ms.ToArray()
            Console.WriteLine("Added custom data to the user:")
            Console.WriteLine(System.Text.Encoding.UTF8.GetString(user.CustomData, 0, user.CustomData.Length))

            ' Register user
            Dim id As Integer = iengine.RegisterUser(user)
            ' This ID is the key that Find reports as Best.Id and that GetUser takes back.
            Console.WriteLine("Registered the user under ID {0}.", id)

            ' Create second user and register her
            user = New User()
            user.Add(New Fingerprint(New Bitmap(datadir & "fp21.bmp"), FingerPosition.LEFT_INDEX))
            user.Add(New Fingerprint(New Bitmap(datadir & "fp22.bmp"), FingerPosition.RIGHT_INDEX))
            doc = New XmlDocument()
            doc.AppendChild(doc.CreateElement("user"))
            With doc.DocumentElement
                .SetAttribute("name", "Larry Page")
                .SetAttribute("SSN", "987-65-4321")
                .SetAttribute("address", "Mountain View")
            End With
            ms = New System.IO.MemoryStream()
            doc.Save(ms)
            user.CustomData = ms.ToArray()
            id = iengine.RegisterUser(user)
            Console.WriteLine("Registered second user under ID {0}.", id)

            ' Create one of the fingerprints as a candidate
            Dim fp3 As New Fingerprint(New Bitmap(datadir & "fp2.bmp"))

            ' Search for best match in the database
            Dim result As SearchResult = iengine.Find(fp3)
            ' When Best is not valid, its Id, Index and Score are not read.
            If result.Best.Valid Then
                Console.WriteLine("Fingerprint fp2.bmp matches user with ID {0}. Similarity score is {1}.", _
                 result.Best.Id, result.Best.Score)
            Else
                Console.WriteLine("Fingerprint fp2.bmp not found in database.")
            End If

            ' Distinguish between fingers of a user
            If result.Best.Valid Then
                ' Get the user's record
                Dim u As User = iengine.GetUser(result.Best.Id)
                ' Best.Index is used to index u.Fingerprints, so it must stay below that user's
                ' Fingerprints.Count.
                Console.WriteLine("Best matching fingerprint has index {0} and position {1}.", _
                 result.Best.Index, u.Fingerprints(result.Best.Index).Position.ToString())

                ' Get user's custom data 
                Dim userDoc As New XmlDocument()
                ' With no resolver, loading the stored custom data resolves no external resources
                ' such as a DTD.
                userDoc.XmlResolver = Nothing
                userDoc.Load(New MemoryStream(u.CustomData))
                With userDoc.DocumentElement
                    Console.WriteLine("User's name is {0}, address {1}, SSN {2}.", _
                     .GetAttribute("name"), .GetAttribute("address"), .GetAttribute("SSN"))
                End With

                ' Extract the matching fingerprint's image
                Dim img As Image = u.Fingerprints(result.Best.Index).Image
                ' Image.Save replaces any found.bmp from an earlier run.
                img.Save(dir & "found.bmp", ImageFormat.Bmp)
                Console.WriteLine("Saved the matching fingerprint in file found.bmp.")
            End If

        ' Catch error and write its message to console
        Catch ex As IEngineException
            ' Only IEngineException is handled; other exceptions, such as from a missing bitmap
            ' file, leave Main after the Finally flush.
            Console.WriteLine("{0} (code {1} = {2})", ex.Message, ex.Code.ToString(), ex.Number)

        Finally
            ' The StreamWriter that replaced console output buffers its text and is not closed
            ' here, so without this flush the last lines may never reach output.txt.
            Console.Out.Flush()
        End Try
    End Sub
End Module
End Namespace
