; The example robot's program: while the button on RB0 is pressed (pulled low), RB1 drives both
; wheels forward and RB2 lights the LED.
        list    p=16f877a
        #include <p16f877a.inc>

        org     0
        bsf     STATUS, RP0
        movlw   b'00000001'     ; RB0 is an input, the rest outputs
        movwf   TRISB
        bcf     STATUS, RP0
        clrf    PORTB
loop
        btfsc   PORTB, 0        ; pressed?
        goto    released
        movlw   b'00000110'     ; drive and LED on
        movwf   PORTB
        goto    loop
released
        clrf    PORTB
        goto    loop
        end
