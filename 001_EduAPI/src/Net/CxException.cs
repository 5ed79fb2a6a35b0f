/*
 * Exception type whose only constructor passes a message to Exception.
 */
using System;

namespace EduAPI.Net
{
    public class CxException : Exception
  {
    public CxException(string msg) : base(msg) { }
  }
}
