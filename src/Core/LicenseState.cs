/*
 * Enumerates licence states, trial states and a clock-back state.
 */
namespace Zenretra.Core
{
    public enum LicenseState { None, Active, Expiring, Expired, Invalid, ClockBack, Trial, TrialOver }
}
