/*
 * Delegate signature for handlers receiving the sender and the new upgrade status.
 */
namespace DataAccessLayer.Models.Upgrades
{
    public delegate void UpgradeStatusChanged(object sender, UpgradingOperationStatus newStatus);
}
