/* Stand-in for _getch and _kbhit of msvcrt.dll, the Windows C runtime, which can't be had here.
   The C# program's build compiles it on non-Windows into libmsvcrt.dll.so. */
#include <poll.h>
#include <termios.h>
#include <unistd.h>

/* Puts a terminal on standard input into no-echo, no-line mode; 0 when it isn't a terminal. */
static int keymode(struct termios *old)
{
  struct termios t;
  if (tcgetattr(0, old) != 0)
    return 0;
  t = *old;
  t.c_lflag &= ~(ICANON | ECHO);
  t.c_cc[VMIN] = 1;
  t.c_cc[VTIME] = 0;
  tcsetattr(0, TCSANOW, &t);
  return 1;
}

/* One key, without echo and without Enter; -1 at end of input. */
int _getch(void)
{
  struct termios old;
  unsigned char c;
  int tty = keymode(&old);
  int n = read(0, &c, 1);
  if (tty)
    tcsetattr(0, TCSANOW, &old);
  return n == 1 ? c : -1;
}

/* Nonzero when a key waits; doesn't block. */
int _kbhit(void)
{
  struct termios old;
  struct pollfd p = { 0, POLLIN, 0 };
  int tty = keymode(&old);
  int n = poll(&p, 1, 0);
  if (tty)
    tcsetattr(0, TCSANOW, &old);
  return n > 0;
}
