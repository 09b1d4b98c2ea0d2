/*
 * Declares three message-only exception types for the workflow code, each passing its message
 * straight to the base Exception.
 */
using System;

namespace Lorvavex.Workflow.Exceptions
{
    public class MissingValueException : Exception
    {
        public MissingValueException(string message) : base(message) { }
    }

    public class NotFoundException : Exception
    {
        public NotFoundException(string message) : base(message) { }
    }

    public class TypeMismatchException : Exception
    {
        public TypeMismatchException(string message) : base(message) { }
    }
}
