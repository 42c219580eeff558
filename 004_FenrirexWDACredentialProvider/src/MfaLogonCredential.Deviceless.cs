using Fenrirex.WDA.CredentialProvider.Interop;

namespace Fenrirex.WDA.CredentialProvider
{
    public partial class MfaLogonCredential
    {
        /// <summary>
        /// Gives the tile a new PinGrid image and/or PinPhrase question, as a checked code or a
        /// refresh link uses the last one up. Without events passed in, the tile's own are used;
        /// before the logon screen advises any, the next GetBitmapValue or GetStringValue fetches
        /// the new one.
        /// </summary>
        private void RefreshDevicelessValues(ICredentialProviderCredentialEvents2 cpce, bool grid, bool phrase)
        {
            Common.Log.AddHeader2("RefreshDevicelessValues");
            Common.Log.AddText($"grid: {grid}, phrase: {phrase}, last token fetched: {_lastCapDate}", true, nameof(RefreshDevicelessValues));

            cpce ??= GetCredentialEvents();
            if (grid)
            {
                // A cap equal to the last one draws nothing, so the last one is forgotten.
                _lastCap = null;
                var fieldId = (uint)View.GetFieldIndex("imgPinGrid");
                if (cpce != null && ((ICredentialProviderCredential)this).GetBitmapValue(fieldId, out var bitmap) == HRESULT.S_OK)
                {
                    cpce.SetFieldBitmap(this, fieldId, bitmap);
                }
            }

            if (phrase)
            {
                var fieldId = (uint)View.GetFieldIndex("lblPinPhrase");
                if (cpce != null && GetStringValue(fieldId, out var question) == HRESULT.S_OK)
                {
                    cpce.SetFieldString(this, fieldId, question);
                }
            }
        }
    }
}
