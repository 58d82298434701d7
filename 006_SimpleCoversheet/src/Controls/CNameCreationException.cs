/*
 * Application exception that carries only a caller-supplied message.
 */
using System;

namespace SimpleCoversheet.Controls
{
    public class CNameCreationException : ApplicationException
    {
        public CNameCreationException(string message) : base(message)
        {
        }
    }
}
