/* Stand-in for an RF tester on a serial line: opens a pseudo-terminal pair, holds the master and
   prints the slave path (the port to give the program under test). Once that side is open it sends
   each command, given as hex (e.g. "01 03 0C 00" or "4000") one per argument or, with no
   arguments, one per line of standard input, and prints every byte that comes back in hex until
   the line has been quiet for a second; text after # is skipped. It does not interpret the answers. */
#define _GNU_SOURCE
#include <fcntl.h>
#include <poll.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <termios.h>
#include <unistd.h>

static int m;

/* Waits until the program under test has the slave open: till then the master reports a hangup. */
static void wait_open(void)
{
	struct pollfd p = { m, POLLIN, 0 };
	while (poll(&p, 1, 100) >= 0 && (p.revents & POLLHUP))
		usleep(100000);
}

static void drain(void)
{
	unsigned char b[256];
	struct pollfd p = { m, POLLIN, 0 };
	int i, n;
	while (poll(&p, 1, 1000) > 0 && (p.revents & POLLIN) && (n = read(m, b, sizeof b)) > 0) {
		printf("<");
		for (i = 0; i < n; i++)
			printf(" %02X", b[i]);
		printf("\n");
		fflush(stdout);
	}
}

static void send(const char *s)
{
	unsigned char b[512];
	int n = 0, d = 0, i;
	for (; *s && *s != '#' && n < (int)sizeof b; s++) {
		if (!strchr("0123456789abcdefABCDEF", *s))
			continue;
		i = *s <= '9' ? *s - '0' : (*s | 0x20) - 'a' + 10;
		if (d++ % 2)
			b[n++] |= i;
		else
			b[n] = i << 4;
	}
	if (d % 2) {
		fprintf(stderr, "odd number of hex digits, not sent\n");
		return;
	}
	if (!n)
		return;
	wait_open();
	if (write(m, b, n) != n)
		perror("write");
	printf(">");
	for (i = 0; i < n; i++)
		printf(" %02X", b[i]);
	printf("\n");
	fflush(stdout);
	drain();
}

int main(int argc, char **argv)
{
	char line[1024];
	struct termios t;
	int s, i;

	if ((m = posix_openpt(O_RDWR | O_NOCTTY)) < 0 || grantpt(m) || unlockpt(m)) {
		perror("pty");
		return 1;
	}
	/* Raw line, so nothing the tester sends is echoed or altered before the program opens it. */
	if ((s = open(ptsname(m), O_RDWR | O_NOCTTY)) >= 0 && !tcgetattr(s, &t)) {
		cfmakeraw(&t);
		tcsetattr(s, TCSANOW, &t);
		close(s);
	}
	printf("%s\n", ptsname(m));
	fflush(stdout);
	for (i = 1; i < argc; i++)
		send(argv[i]);
	if (argc < 2)
		while (fgets(line, sizeof line, stdin))
			send(line);
	return 0;
}
