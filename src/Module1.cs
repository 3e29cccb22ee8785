internal partial class Module1
{
	private const int S_OK = 0;
	private const int S_FALSE = 1;
	private const int STRSAFE_E_INVALID_PARAMETER = unchecked((int)0x80070057);
	private const int STRSAFE_E_INSUFFICIENT_BUFFER = unchecked((int)0x8007007A);

	internal static unsafe int StringCbCopyW(char* pszDest, uint cbDest, char* pszSrc)
	{
		int hr = S_OK;
		// cbDest is a byte count, so shifting right by one gives whole wide characters: 512 bytes
		// gives 256, and an odd count drops its last byte. A size of zero, or one above the signed
		// 32-bit maximum, is rejected before anything is written.
		uint cchDest = cbDest >> 1;
		if (cchDest == 0u || cchDest > 2147483647u)
		{
			hr = STRSAFE_E_INVALID_PARAMETER;
		}
		if (hr >= 0)
		{
			// No length is reported back (null pointer), and the copy limit is one below the
			// largest accepted size, so only the destination size or the source terminator ends
			// the copy.
			hr = CopyWideStringBounded(pszDest, cchDest, null, pszSrc, 2147483646u);
		}
		return hr;
	}

	/// <summary>
	/// Copies until the source terminator, until cchToCopy runs out, or until the destination
	/// fills, and always writes a terminator. When the destination fills, the last copied character
	/// is overwritten: with cchDest 3 and source "abcd", "abc" is copied, then the pointer steps
	/// back, giving "ab", length 2 and STRSAFE_E_INSUFFICIENT_BUFFER.
	/// </summary>
	internal static unsafe int CopyWideStringBounded(char* pszDest, uint cchDest, uint* pcchNewDestLength, char* pszSrc, uint cchToCopy)
	{
		int hr = S_OK;
		uint cchNewDestLength = 0u;
		if (cchDest != 0u)
		{
			while (cchToCopy != 0u && *pszSrc != '\0')
			{
				*pszDest++ = *pszSrc++;
				cchDest--;
				cchToCopy--;
				cchNewDestLength++;
				// Leaving here with cchDest at zero sends control into the truncation branch
				// below.
				if (cchDest == 0u)
				{
					break;
				}
			}
		}
		if (cchDest == 0u)
		{
			pszDest--;
			cchNewDestLength--;
			hr = STRSAFE_E_INSUFFICIENT_BUFFER;
		}
		*pszDest = '\0';
		if (pcchNewDestLength != null)
		{
			*pcchNewDestLength = cchNewDestLength;
		}
		return hr;
	}

	//***********************************************************************************************
	//Механизм блокировки базы одновременного запуска двух программ если блокировку не снять то программу не запустить
	internal static unsafe int Delete_list_reg()
	{
		// The handle in hMutex is released and closed before the result of Kontrola_list_reg is
		// returned.
		ReleaseMutex(hMutex);
		CloseHandle(hMutex);
		return Kontrola_list_reg();
	}

	//конвертируем  одно строки в другое wchar strin  в string 
	internal static unsafe string ConvertWchS(char* sBuffer)
	{
		int i = 0; string tmp, sReturn; int iBufLen = 0;
		sReturn = null;
		// A null or empty source gives length 0, so the method returns null rather than an empty
		// string.
		iBufLen = GetWideStringLength(sBuffer);
		if (0 < iBufLen)
		{
			do
			{
				tmp = sBuffer[i].ToString();
				// Each character is lowercased on its own and appended, so "AbC" comes back as
				// "abc".
				tmp = tmp.ToLower();
				sReturn = sReturn + tmp;
				i++;
			} while (i < iBufLen);
		}
		return sReturn;
	}

	internal static unsafe string ConvertCAtlS(char* sBuffer)
	{
		int i = 0; string sReturn; int iBufLen = 0;
		sReturn = null;
		iBufLen = GetWideStringLength(sBuffer);
		if (0 < iBufLen)
		{
			do
			{
				// Same as ConvertWchS but keeps case; null or empty input also returns null.
				sReturn = sReturn + sBuffer[i].ToString();
				i++;
			} while (i < iBufLen);
		}
		return sReturn;
	}

	internal static unsafe int GetWideStringLength(char* psz)
	{
		// The null check keeps wcslen from reading through a null pointer.
		if (psz == null)
		{
			return 0;
		}
		return (int)wcslen(psz);
	}

	//-----------------------------------------------------------------------------
	// Возвращает информацию об ошибке.
	internal static int Error_()
	{
		// Holds the code set by the last Read/Write call: 0 success, 1 hPametoveMisto is null, 2
		// Filtruj_Adresu gave -1, 3 ErrorKodOpenPort is -1.
		return ErrorKod; //вортим код последней ошибки
	}

	//-----------------------------------------------------------------------------
	// Пишет байт Data в порт с адресом CurrentPortData.FAddressData. 
	internal static unsafe int Write_Data(int hodnota)
	{
		ushort Adress = 0;
		ErrorKod = 0;
		if (ErrorKodOpenPort != -1)
			if (hPametoveMisto != null) {
				// Index 0 is used here, 1 by the Status methods and 2 by the Control methods.
				int tmp = Filtruj_Adresu(0);
				//проверка введеного адреса
				if (tmp != -1) {
					Adress = (ushort)tmp;
					// Only the low 8 bits of hodnota are written, so 0x1FF writes 0xFF.
					_outp(Adress, (byte)hodnota);
				}
				else {
					ErrorKod = 2;
					return -1; //порт не найден
				}
			}
			else {
				ErrorKod = 1;
				return -1;
			}
		else { ErrorKod = 3; return -1; }
		// On success the port address used is returned, so any value other than -1 means the write
		// happened.
		return Adress;
	}

	// Пишет байт Data в порт с адресом CurrentPortData.FAddressStatus. 
	internal static unsafe int Write_Status(int hodnota)
	{
		ushort Adress = 0;
		ErrorKod = 0;
		//проверяем было ли открыто устройство
		if (ErrorKodOpenPort != -1)
			if (hPametoveMisto != null) {
				int tmp = Filtruj_Adresu(1);
				//проверка введеного адреса
				if (tmp != -1) {
					Adress = (ushort)tmp;
					_outp(Adress, (byte)hodnota);
				}
				else {
					ErrorKod = 2;
					return -1; //порт не найден
				}
			}
			else {
				ErrorKod = 1;
				return -1;
			}
		else { ErrorKod = 3; return -1; }
		return Adress;
	}

	// Пишет байт Data в порт с адресом CurrentPortData.FAddressControl. 
	internal static unsafe int Write_Control(int hodnota)
	{
		ushort Adress = 0;
		ErrorKod = 0;
		if (ErrorKodOpenPort != -1) 
			if (hPametoveMisto != null) {
			//проверка введеного адреса
			int tmp = Filtruj_Adresu(2);
			if (tmp != -1) {
				Adress = (ushort)tmp;
				_outp(Adress, (byte)hodnota);
			}
			else { 
				ErrorKod = 2;
				return -1; //порт не найден
			}
		}
		else {
			ErrorKod = 1;
			return -1;
		}
		else { ErrorKod = 3; return -1; }
		return Adress;
	}

	/// <summary>
	/// Unlike Write_Data, this skips the ErrorKodOpenPort check and address filtering, and writes
	/// to whatever address the caller gives.
	/// </summary>
	internal static unsafe int Write(ushort AdresaPortu, int hodnota)
	{
		ErrorKod = 0;
		if (hPametoveMisto != null) {
			_outp(AdresaPortu, (byte)hodnota);
			return AdresaPortu;
		}
		else {
			ErrorKod = 1;
			return -1;
		}
	}

	//-----------------------------------------------------------------------------

	internal static unsafe int Read(ushort AdresaPortu)
	{
		ErrorKod = 0;
		// A failed read also returns 0, the same as a port reading 0, so callers must check Error_
		// to tell them apart.
		if (hPametoveMisto != null) return (byte)_inp(AdresaPortu); else { ErrorKod = 1; return 0; }
	}

	//-----------------------------------------------------------------------------

	internal static unsafe int Read_Data()
	{
		ErrorKod = 0;
		if (ErrorKodOpenPort != -1)
			if (hPametoveMisto != null) {
				int tmp = Filtruj_Adresu(0);
				if (tmp != -1) {
					ushort Adress = (ushort)tmp;
					// Failures here return 0, not -1, and set ErrorKod as in the write methods.
					return (byte)_inp(Adress);
				}
				else {
					ErrorKod = 2;
					return 0; //порт не найден
				}
			}
			else {
				ErrorKod = 1;
				return 0;
			}
		else
		{
			ErrorKod = 3;
			return 0;
		}
	}

	internal static unsafe int Read_Status()
	{
		ErrorKod = 0;
		if (ErrorKodOpenPort != -1)
			if (hPametoveMisto != null) {
				int tmp = Filtruj_Adresu(1);
				if (tmp != -1) {
					ushort Adress = (ushort)tmp;
					return (byte)_inp(Adress);
				}
				else {
					ErrorKod = 2;
					return 0; //порт не найден
				}
			}
			else {
				ErrorKod = 1;
				return 0;
			}
		else
		{
			ErrorKod = 3;
			return 0;
		}
	}

	internal static unsafe int Read_Control()
	{

		ErrorKod = 0;
		if (ErrorKodOpenPort != -1)
			if (hPametoveMisto != null) {
				int tmp = Filtruj_Adresu(2);
				if (tmp != -1) {
					ushort Adress = (ushort)tmp;
					return (byte)_inp(Adress);

				}
				else {
					ErrorKod = 2;
					return 0; //порт не найден
				}
			}
			else {
				ErrorKod = 1;
				return 0;
			}
		else
		{
			ErrorKod = 3;
			return 0;
		}
	}

	internal static unsafe void CopyStrucNull(PORT_CONFIG_CHAR* PortConfig)
	{
		// All four fields are set to -1.
		PortConfig->Flag_init = -1;
		PortConfig->GeneralAddress = -1;
		PortConfig->ControlPort = -1;
		PortConfig->TimeForOperation = -1;
	}

	//копирует из одного в другое char
	internal static unsafe int CopyString(char* pszDest, char* pszSrc)
	{
		// 512 bytes allows 256 characters, terminator included. Only S_OK maps to 1; every other
		// result, including truncation, gives -1.
		switch (StringCbCopyW(pszDest, 512u, pszSrc))
		{
		case STRSAFE_E_INVALID_PARAMETER:
			return -1;
		case STRSAFE_E_INSUFFICIENT_BUFFER:
			return -1;
		case S_FALSE:
			return -1;
		case S_OK:
			return 1;
		default:
			return -1;
		}
	}
}
