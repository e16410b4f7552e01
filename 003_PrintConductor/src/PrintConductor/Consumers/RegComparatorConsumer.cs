/*
 * Reads and checks the stored registration key and performs online activation, reporting progress
 * through the logger given at construction. NewAuthentication turns the key into activation and
 * settings modes, falling back to the caller's modes, and sets the base flag from the chosen
 * activation mode. LoginAuthentication sends the activation request, checks and saves the returned
 * key, and turns server error codes into messages through RateAuthentication.
 */
using PrintConductor.Messages;
using Utils;

namespace PrintConductor.Consumers
{
	internal class RegComparatorConsumer : BaseContainerMessage
	{
		internal RegComparatorConsumer(string key, int start_selection, int templength, bool isvalue2, XmlLogger attr3, bool extractsetup4): base(key, start_selection, templength, isvalue2, extractsetup4)
		{
			m_MappingModel = attr3;
		}

		/// <summary>
		/// The out values start as the caller's modes and true, so they keep those values when the
		/// key cannot be read and false is returned. The key text is returned through the last out
		/// value even on failure.
		/// </summary>
		internal bool NewAuthentication(out UserResourceShareMode instance, out UserResourceShareMode cont, out bool dic, UserResourceShareMode map2, UserResourceShareMode config3, out string visitor4)
		{
			instance = map2;
			cont = config3;
			dic = true;
			visitor4 = DisableAuthentication(6);
			bool isValid = true;
			if (LogoutAuthentication(visitor4, out var result))
			{
				// Two specific raw values keep or force the modes without decoding. Every other
				// value goes through ParamsBase, and a value it rejects makes the method return
				// false while the flags below are still set.
				if (result == 1128551935u)
				{
					instance = map2;
					cont = config3;
				}
				else if (result == 1128551680u)
				{
					instance = UserResourceShareMode.PER_USER_FORCED;
					cont = config3;
				}
				else
				{
					var loginResult = new ParamsBase { _SerializerBase = result };
					if (loginResult.SearchVal())
					{
						instance = loginResult.FindVal();
						cont = loginResult.Settings;
					}
					else
					{
						isValid = false;
					}
				}
				// True only when the low byte is all ones: 0x1FF gives true, 0x1FE gives false.
				dic = (result & 0xff) == 0xff;
				m_AdapterModel = !CheckAuthentication(instance);
				return isValid;
			}
			return false;
		}

		internal bool LoginAuthentication(string param, string visitor)
		{
			m_MappingModel.Info("Your Serial Number and Authentication Number are being sent to zenbeZo SIA over the Internet for " + _PolicyModel + " activation. Please refer to Privacy Policy for more information.");
			m_MappingModel.Info("Receiving activation key...");
			var client = new WebClientEx();
			string resultStr;
			// The activation address is the second GetFile argument, and the caller's request
			// string is passed as the third.
			if (!client.GetFile(out resultStr, CustomizeAuthentication(), visitor))
			{
				m_MappingModel.Error("Activation failed. Please check your Internet connection.");
				return false;
			}
			// A reply starting with OK carries the key after those two letters. The key is
			// accepted when its check gives Ok or UnsupportedOs, and is then saved.
			if (resultStr.Substring(0, 2) == "OK")
			{
				resultStr = resultStr.Substring(2);
				var verifyResult = FindAuthentication(resultStr, 6);
				if (verifyResult != MSBuildResult.Ok && verifyResult != MSBuildResult.UnsupportedOs)
				{
					m_MappingModel.Error("Bad serial number. Please contact our technical support.");
					return false;
				}
				if (!CompareGlobal(resultStr))
				{
					m_MappingModel.Error("Error saving Activation Key. Please contact our technical support.");
					return false;
				}
				m_MappingModel.Ok("Activation successully completed.");
				return true;
			}

			// A reply starting with err carries one digit after it. For example, "err3" is
			// reported as code 3, and a non-digit becomes UndefinedError. Any other reply is
			// UndefinedError.
			if (resultStr.Substring(0, 3) != "err")
			{
				RateAuthentication(PublisherBase.UndefinedError);
			}
			else
			{
				if (!int.TryParse(resultStr.Substring(3, 1), out var resVal))
				{
					resVal = (int)PublisherBase.UndefinedError;
				}
				RateAuthentication((PublisherBase)resVal);
			}
			m_MappingModel.Warning("Please try to activate " + _PolicyModel + " again with the help of our web form.");
			return false;
		}

		private void RateAuthentication(PublisherBase reference)
		{
			string str = "";
			switch (reference)
			{
				// Codes without their own case, UndefinedError among them, get the generic
				// server-error message.
				default:
					str = _PolicyModel + " could not be activated due to an unknown server error.";
					break;
				case PublisherBase.InvalidSerial:
					str = _PolicyModel + " could not be activated because your serial number is not valid.";
					break;
				case PublisherBase.WaitForPayment:
					str = _PolicyModel + " could not be activated because the payment notification for your serial number has not been received yet." + "Please try again in 30 minutes or try to activate " + _PolicyModel + " with the help of our web form.";
					break;
				case PublisherBase.UnsupportedOs:
					str = _PolicyModel + " could not be activated because the activation limit for your serial number has been exceeded.";
					break;
				case PublisherBase.DynamicMessageHandlerError2:
					str = _PolicyModel + " could not be activated because we could not recognise your serial number.";
					break;
				case PublisherBase.DynamicMessageHandlerError1:
					str = _PolicyModel + " could not be activated due to an unexpected database error.";
					break;
			}
			m_MappingModel.Error(str);
		}

		/// <summary>
		/// True for per-machine activation, or for per-user-optional activation on a Windows
		/// Server. This is the same rule ReadAuthentication applies to the stored mode.
		/// </summary>
		internal static bool CheckAuthentication(UserResourceShareMode i)
		{
			if (i == UserResourceShareMode.PER_MACHINE)
			{
				return true;
			}
			if (i == UserResourceShareMode.PER_USER_OPTIONAL && OSVersionInfo.IsWindowsServer())
			{
				return true;
			}
			return false;
		}
	}
}
