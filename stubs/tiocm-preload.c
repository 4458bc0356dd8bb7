/* Preload (LD_PRELOAD) para la línea serie de las pruebas: un pseudo-terminal no tiene líneas de
   control del módem y el kernel contesta ENOTTY a TIOCMGET, TIOCMSET, TIOCMBIS y TIOCMBIC, con lo
   que fallan RtsEnable/DtrEnable de SerialPort. Aquí esas cuatro peticiones se dan por buenas;
   todo lo demás pasa tal cual al ioctl de la libc. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list ap;
    va_start(ap, request);
    void *arg = va_arg(ap, void *);
    va_end(ap);

    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");

    int rc = real_ioctl(fd, request, arg);
    if (rc == -1 && errno == ENOTTY &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET)
            *(int *)arg = 0;
        return 0;
    }
    return rc;
}
