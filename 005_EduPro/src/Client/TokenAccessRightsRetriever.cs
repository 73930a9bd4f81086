using System;
using System.Reflection;
using ApplicationDataDLL;
using Client.TabControl;
using GarneRo.Core;
using log4net;
using RalmeVo;

namespace Client
{
    public class TokenAccessRightsRetriever : ITokenAccessRightsRetriever
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private readonly ITokenValidatorFactory _validatorFactory;
        private readonly IConsoleUserSearchFactory _userSearchFactory;

        public TokenAccessRightsRetriever(ITokenValidatorFactory validatorFactory, IConsoleUserSearchFactory userSearchFactory)
        {
            _validatorFactory = validatorFactory;
            _userSearchFactory = userSearchFactory;
        }

        public Option<clsAccessRight2> ReadAccessRights(string token)
        {
            try
            {
                var principal = _validatorFactory.BuildTokenValidator().Validate(token).Result;
                var email = principal.GetEmail();
                var user = email != "" ? email : principal.Identity?.Name;
                var rights = user == null ? null : _userSearchFactory.Build().FindAccessRights(user) as clsAccessRight2;
                return rights != null ? Option.Some(rights) : Option.None<clsAccessRight2>();
            }
            catch (Exception ex)
            {
                Log.InfoFormat("ReadAccessRights: token refused: {0}", ex.GetBaseException().Message);
                return Option.None<clsAccessRight2>();
            }
        }
    }
}
