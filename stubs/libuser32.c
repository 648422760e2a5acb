/*
 * Plain stand-in for the window functions of Windows' user32.dll that modGlobal declares, for
 * Mono on Linux (loaded as libuser32.so from the program's folder). This desktop has none of the
 * browser's dialog windows, so the finders find none (0) and the others do nothing.
 */
#include <stddef.h>
#include <stdint.h>

intptr_t FindWindow(const char *classe, const char *titulo) { (void)classe; (void)titulo; return 0; }
intptr_t FindWindowEx(intptr_t pai, intptr_t depois, const char *classe, const char *titulo)
{
    (void)pai; (void)depois; (void)classe; (void)titulo;
    return 0;
}
intptr_t GetWindow(intptr_t janela, int comando) { (void)janela; (void)comando; return 0; }
intptr_t SendMessage(intptr_t janela, int msg, intptr_t wparam, intptr_t lparam)
{
    (void)janela; (void)msg; (void)wparam; (void)lparam;
    return 0;
}
int SendNotifyMessage(intptr_t janela, int msg, intptr_t wparam, intptr_t lparam)
{
    (void)janela; (void)msg; (void)wparam; (void)lparam;
    return 0;
}
int ShowWindow(intptr_t janela, int modo) { (void)janela; (void)modo; return 0; }
intptr_t SetActiveWindow(intptr_t janela) { (void)janela; return 0; }
