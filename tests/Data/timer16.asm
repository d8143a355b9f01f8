; Timer0 (16 bit, no prescaler) overflows into the interrupt at 0x8, which counts in 0x20.
        list    p=18f4550
        #include <p18f4550.inc>
        org     0
        goto    start
        org     8
        incf    0x20, F, A
        bcf     INTCON, TMR0IF, A
        retfie
start   movlw   b'10001000'     ; TMR0ON, 16 bit, instruction clock, PSA set: no prescaler
        movwf   T0CON, A
        movlw   0xFF
        movwf   TMR0H, A
        movlw   0xF0
        movwf   TMR0L, A
        bsf     INTCON, TMR0IE, A
        bsf     INTCON, GIE, A
loop    incf    0x21, F, A
        bra     loop
        end
