/*
 * Refreshes the panel's shuffle, equaliser and scrobble toggles: each public method passes the On
 * and Off trigger types of one setting together to InvalidateVisibleTrigger.
 */
using System.Windows.Forms;
using ObvaTo.Properties;

namespace ObvaTo
{
    public partial class Plugin
    {
        internal sealed partial class TheatrePanel : Control
        {
            /// <summary>
            /// Takes no argument and names both types, so callers need not pass the current shuffle
            /// state.
            /// </summary>
            public void SetShuffleOnOff()
            {
                InvalidateVisibleTrigger(VisibleTriggerType.ShuffleOn, VisibleTriggerType.ShuffleOff);
            }

            public void SetEqualiserOnOff()
            {
                InvalidateVisibleTrigger(VisibleTriggerType.EqualiserOn, VisibleTriggerType.EqualiserOff);
            }

            public void SetScrobbleOnOff()
            {
                InvalidateVisibleTrigger(VisibleTriggerType.ScrobbleOn, VisibleTriggerType.ScrobbleOff);
            }
        }
    }
}
