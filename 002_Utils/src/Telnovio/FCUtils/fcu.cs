namespace Telnovio.FCUtils {
  using Utils;
  using HelperID = Utils.HelperId;
  using ERetcode = Utils.ERetcode;

}
