Imports System.Security.Cryptography
Imports System.IO
Imports System.Text

' -------------------------------------------
' WPA Code
' -------------------------------------------
' 
Public Class clsWLANEncryption

   ' Because this is sample code another KEY than the Pronto KEY was chosen
   Private Const C_PASSWORD_WLAN As String = "YOUR_WLAN_ENCRYPTION_PASSWORD"

   Public Shared Function AESEncrypt(ByVal strOrgText As String) As String
      ' Dieses Beispiel zeigt wie man die AES (Advanced Encryption Standard, auch Rijndael genannt) zur Verschlüsselung 
      ' benutzen kann.
      Try
         ' Schritt 1: Einstellungen vornehmen
         ' ----------------------------------
         ' Zunächst einmal benötigen wir ein Objekt der RijndaelManaged Klasse
         ' Die Klasse bietet uns viele Einstellungsmöglichkeiten:
         ' .KeySize = Die Größe des Schlüssels (128, 192, 256 Bit)
         ' .BlockSize = Die Größe der Datenblöcke (128, 192, 256 Bit)
         ' .Padding = Wie soll mit Füllwerten umgegangen werden
         ' .Mode = Modus: ECB, CBC, usw. (CipherMode.CBC)
         ' .Key = Geheimer Schlüssel, wird hier aus dem MD5-Hash des Passworts mit fester Länge von 128 Bit erzeugt
         ' .IV = Initialisierungswert, wird hier zufällig erzeugt

         ' Dadurch das wir den Key aus dem Hash-Wert des Passworts erzeugen, müssen wir ihn nicht übertragen.
         ' Sender und Empfänger müssen lediglich das gleiche Passwort kennen.

         ' Neue Instanz von RijndaelManaged erstellen
         ' -------------------------------------------
         Dim oAes = New RijndaelManaged

         ' Hashwert des Passworts erzeugen
         ' -------------------------------
         ' Wir benötigen nun den Hashwert des eingegebenen Passworts.
         ' Hier wird der korrekte Key errechnet und wir stellen sicher, das sowohl Sender und
         ' Empfänger mit gleichen Schlüsseln rechnen.
         Dim MD5hasher As New System.Security.Cryptography.MD5CryptoServiceProvider

         ' Alternattiv: Hier könnte auch SHA1 verwendet werden. SHA1 ist aber etwas langsamer.
         Dim key As Byte() = MD5hasher.ComputeHash(System.Text.Encoding.UTF8.GetBytes(C_PASSWORD_WLAN))
         MD5hasher.Clear()

         ' Key für die Instanz festlegen
         ' -----------------------------
         ' Der Key wird für das Objekt festgelegt, und kann natürlich auch wieder ausgelesen werden
         oAes.Key = key

         ' IV erzeugen
         ' -----------
         ' Das IV (Initialisierungswert) wird zufällig erzeugt:
         oAes.GenerateIV()
         Dim iv As Byte() = oAes.IV

         ' Stream erzeugen
         ' Der Encrypted-Datastream wird in einem MemoryStream gespeichert, so müssen wir ihn auch nicht 
         ' als Datei im System, sondern können ihn als String versenden.
         Dim mStream As New System.IO.MemoryStream

         ' IV in Stream schreiben
         ' ----------------------
         ' IV MUSS mit übertragen werden. Um es möglichst einfach zu gestalten
         ' wird es als erste 16 Byte des Datenstromes vorne angestellt.
         mStream.Write(iv, 0, iv.Length)

         ' CryptoStream erzeugen
         ' Der CryptoStream verschlüsselt alles, was in ihn geschrieben wird, in den MemoryStream.
         Dim encryptStream As New System.Security.Cryptography.CryptoStream(mStream, _
            oAes.CreateEncryptor(), _
            System.Security.Cryptography.CryptoStreamMode.Write)

         ' Daten als Stream erzeugen
         ' -------------------------
         ' Hier wird aus den Klartextinput ein Array aus Bytes erzeugt, das wir Verschlüsseln können.
         Dim plainText As Byte() = System.Text.Encoding.UTF8.GetBytes(strOrgText)

         ' AES-Verschlüsselung
         ' Der Stream wird mit Klartext gefüllt.
         encryptStream.Write(plainText, 0, plainText.Length)
         encryptStream.FlushFinalBlock()

         ' Byte Array erzeugen
         ' -------------------
         Dim cipherText As Byte() = mStream.ToArray()

         ' String ausgeben
         ' Nun machen wir aus dem Bytestream einen Base64-String
         Dim strReturn As String = System.Convert.ToBase64String(cipherText)

         ' Alles Schliessen
         ' ----------------
         encryptStream.Close()
         oAes.Clear()

         Return strReturn
      Catch ex As Exception
         Return ""
      End Try
   End Function

Public Shared Function AESDecrypt(ByVal strEncryptionText As String) As String
   Try
      ' Jetzt die Entschlsselung
      Dim oAes = New RijndaelManaged()
      Dim bufferLen As Integer = 16

      Dim MD5hasher As New System.Security.Cryptography.MD5CryptoServiceProvider

      Dim key As Byte()
      key = MD5hasher.ComputeHash(System.Text.Encoding.UTF8.GetBytes(C_PASSWORD_WLAN))
      MD5hasher.Clear()

      ' wir brauchen einen Stream aus der Datenquelle
      Dim cipherText As Byte()
      cipherText = Convert.FromBase64String(strEncryptionText)

      Dim dStream As New System.IO.MemoryStream(cipherText)

      ' der IV-Key wurde als ersten Teil hineingepackt
      Dim iv As Byte()
      ReDim iv(15)

      ' IV lesen aus dem Datenstream
      '
      dStream.Read(iv, 0, bufferLen)

      oAes.IV = iv
      oAes.Key = key

      ' nun wieder einen lesenden Stream aus dem Reader holen
      Dim decryptStream As New System.Security.Cryptography.CryptoStream(dStream, oAes.CreateDecryptor(), System.Security.Cryptography.CryptoStreamMode.Read)

      ' wieder Speicher für die Rückgabe
      Dim plainTextBillData As Byte()
      ReDim plainTextBillData((dStream.Length - bufferLen))

      ' Text aus dem Stream ins Array lesen
      '
      Dim plainCount As Integer = decryptStream.Read(plainTextBillData, 0, plainTextBillData.Length)

      ' Jetzt einen String aus dem Bytearray erzeugen.
      '
      Dim plainText As String
      plainText = System.Text.Encoding.UTF8.GetString(plainTextBillData, 0, plainCount)

      decryptStream.Close()
      oAes.Clear()

      Return plainText

   Catch ex As Exception
      Return ""
   End Try
End Function
End Class
