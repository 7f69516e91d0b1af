// Stand-in for LuaInterface (Lua 5.1 with a .NET bridge), which no registry serves: only the members
// that LuaTextTemplate calls, handed on to the served NLua (Lua 5.4 with a .NET bridge).
// Lua 5.4's differences stay: setfenv is given for level 0 alone, and there is no getfenv, module,
// unpack or loadstring; numbers may be integers, and table.unpack, load and _ENV stand in for them.
using System;
using System.Reflection;

namespace LuaInterface
{
    public class Lua
    {
        /// <summary>
        /// setfenv(0, t) as in Lua 5.1: the registry's entry LUA_RIDX_GLOBALS (2) is the globals
        /// table that every chunk loaded afterwards sees and the indexer sets.
        /// </summary>
        private const string CODE_SETFENV = "function setfenv(level, t) debug.getregistry()[2] = t end";

        private readonly NLua.Lua _lua = new NLua.Lua();

        public Lua()
        {
            _lua.DoString(CODE_SETFENV);
        }

        public void RegisterFunction(string path, object target, MethodBase function)
        {
            _lua.RegisterFunction(path, target, function);
        }

        /// <summary>
        /// Every Lua error comes out as a LuaScriptException; one raised by a .NET call keeps that
        /// exception as its InnerException.
        /// </summary>
        public object[] DoString(string chunk)
        {
            try
            {
                return _lua.DoString(chunk);
            }
            catch (NLua.Exceptions.LuaException ex)
            {
                throw new Exceptions.LuaScriptException(ex.Message, ex.InnerException);
            }
        }

        /// <summary>
        /// Sets a global in the current globals table.
        /// </summary>
        public object this[string fullPath]
        {
            set { _lua[fullPath] = value; }
        }

        public void Close()
        {
            _lua.Close();
        }
    }
}

namespace LuaInterface.Exceptions
{
    public class LuaScriptException : Exception
    {
        public LuaScriptException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }
}
