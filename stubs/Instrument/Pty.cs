// Stand-in for the instrument's serial line: a pseudo-terminal pair opened through libc. The
// program opens the slave side by name (or through a link to it); the stand-in reads and writes
// the master side.
using System;
using System.IO;
using System.Runtime.InteropServices;

namespace InstrumentStub
{
    internal sealed class Pty
    {
        private const int O_RDWR = 2, O_NOCTTY = 0x100, TCSANOW = 0;
        private const short POLLIN = 1;

        [StructLayout(LayoutKind.Sequential)]
        private struct PollFd { public int fd; public short events; public short revents; }

        [DllImport("libc", SetLastError = true)] private static extern int posix_openpt(int flags);
        [DllImport("libc", SetLastError = true)] private static extern int grantpt(int fd);
        [DllImport("libc", SetLastError = true)] private static extern int unlockpt(int fd);
        [DllImport("libc", SetLastError = true)] private static extern IntPtr ptsname(int fd);
        [DllImport("libc", SetLastError = true)] private static extern int open(string path, int flags);
        [DllImport("libc", SetLastError = true)] private static extern IntPtr read(int fd, byte[] buf, IntPtr count);
        [DllImport("libc", SetLastError = true)] private static extern IntPtr write(int fd, byte[] buf, IntPtr count);
        [DllImport("libc", SetLastError = true)] private static extern int poll([In, Out] PollFd[] fds, UIntPtr nfds, int timeout);
        [DllImport("libc", SetLastError = true)] private static extern int tcgetattr(int fd, byte[] termios);
        [DllImport("libc", SetLastError = true)] private static extern int tcsetattr(int fd, int action, byte[] termios);
        [DllImport("libc")] private static extern void cfmakeraw(byte[] termios);
        [DllImport("libc", SetLastError = true)] private static extern int symlink(string target, string link);
        [DllImport("libc", SetLastError = true)] private static extern int unlink(string path);

        private readonly int m_master;
        private readonly object m_writeLock = new object();

        public string SlavePath { get; }

        public Pty()
        {
            m_master = posix_openpt(O_RDWR | O_NOCTTY);
            if (m_master < 0 || grantpt(m_master) != 0 || unlockpt(m_master) != 0)
                throw new IOException("Cannot open a pseudo-terminal: errno " + Marshal.GetLastWin32Error());
            SlavePath = Marshal.PtrToStringAnsi(ptsname(m_master));

            // The stand-in holds the slave open itself, so the line stays up while the program closes
            // and reopens its port, and sets it raw (no echo, no line editing) like a serial line.
            int slave = open(SlavePath, O_RDWR | O_NOCTTY);
            byte[] termios = new byte[256];
            if (slave < 0 || tcgetattr(slave, termios) != 0)
                throw new IOException("Cannot open " + SlavePath + ": errno " + Marshal.GetLastWin32Error());
            cfmakeraw(termios);
            tcsetattr(slave, TCSANOW, termios);
        }

        /// <summary>Makes (or replaces) a symbolic link to the slave side.</summary>
        public void Link(string linkPath)
        {
            linkPath = Path.GetFullPath(linkPath);
            unlink(linkPath);
            if (symlink(SlavePath, linkPath) != 0)
                throw new IOException("Cannot link " + linkPath + ": errno " + Marshal.GetLastWin32Error());
        }

        /// <summary>Waits up to timeoutMs for bytes from the program; returns 0 when none came.</summary>
        public int Read(byte[] buffer, int timeoutMs)
        {
            PollFd[] fds = { new PollFd { fd = m_master, events = POLLIN } };
            if (poll(fds, (UIntPtr)1, timeoutMs) <= 0 || (fds[0].revents & POLLIN) == 0) return 0;
            long n = (long)read(m_master, buffer, (IntPtr)buffer.Length);
            return n > 0 ? (int)n : 0;
        }

        public void Write(byte[] bytes)
        {
            lock (m_writeLock)
            {
                write(m_master, bytes, (IntPtr)bytes.Length);
            }
        }
    }
}
