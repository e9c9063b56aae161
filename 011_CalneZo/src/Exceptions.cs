using System;

namespace CalneZo
{
    /// <summary>The signed-in user has no right on what the request names (403).</summary>
    public class ForbiddenException : Exception
    {
        public ForbiddenException() { }
        public ForbiddenException(string message) : base(message) { }
    }

    /// <summary>What the request names does not exist (404).</summary>
    public class NotFoundException : Exception
    {
        public NotFoundException() { }
        public NotFoundException(string message) : base(message) { }
    }

    /// <summary>What the request would create already exists (409).</summary>
    public class DuplicateException : Exception
    {
        public DuplicateException() { }
        public DuplicateException(string message) : base(message) { }
    }
}
