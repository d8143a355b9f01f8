; Timer0 without prescaler overflows into the interrupt at 0x4, which counts in 0x20 and returns.
        list    p=16f877a
        #include <p16f877a.inc>
        org     0
        goto    start
        org     4
        incf    0x20, f
        bcf     INTCON, T0IF
        retfie
start
        bsf     STATUS, RP0
        movlw   b'11011000'     ; T0CS clear: instruction clock; PSA set: no prescaler
        movwf   OPTION_REG
        bcf     STATUS, RP0
        movlw   0xF0
        movwf   TMR0
        bsf     INTCON, T0IE
        bsf     INTCON, GIE
loop
        incf    0x21, f         ; the main loop runs between interrupts
        goto    loop
        end
