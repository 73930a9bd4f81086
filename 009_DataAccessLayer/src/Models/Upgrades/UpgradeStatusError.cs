/*
 * Delegate signature for handlers receiving the failing upgrade step and its exception.
 */
using System;

namespace DataAccessLayer.Models.Upgrades
{
    public delegate void UpgradeStatusError(object sender, UpgradingOperationStatus failingStep, System.Exception exception);
}
