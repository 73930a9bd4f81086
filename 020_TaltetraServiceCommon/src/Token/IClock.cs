/*
 * Abstracts reading the current time so that a different clock source can be supplied.
 */
using System;

namespace Taltetra.Service.Common.Token
{
    public interface IClock
    {
        DateTime GetCurrentTime();
    }
}
